''' <summary>
''' Reads and writes the updater's settings under HKEY_CURRENT_USER\Software\Prinovan\Updater on
''' each get and set.
''' </summary>
Public Module SettingsEditor

    Private Const SettingsKey As String = "Software\Prinovan\Updater"

    Private Function ReadValue(ByVal Name As String, ByVal DefaultValue As Object, Optional ByVal SubKey As String = "") As Object
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey & SubKey)
            If Key Is Nothing Then Return DefaultValue
            Return Key.GetValue(Name, DefaultValue)
        End Using
    End Function

    Private Sub WriteValue(ByVal Name As String, ByVal Value As Object, Optional ByVal SubKey As String = "")
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey & SubKey)
            Key.SetValue(Name, Value)
        End Using
    End Sub

    ''' <summary>
    ''' Name of the proxy server; empty when no proxy is used
    ''' </summary>
    Public Property ProxyServer As String
        Get
            Return CStr(ReadValue("ProxyServer", String.Empty))
        End Get
        Set(value As String)
            WriteValue("ProxyServer", value)
        End Set
    End Property

    Public Property ProxyPort As Integer
        Get
            Return CInt(ReadValue("ProxyPort", 8080))
        End Get
        Set(value As Integer)
            WriteValue("ProxyPort", value)
        End Set
    End Property

    Public Property ProxyRequiresAuthentication As Boolean
        Get
            Return CBool(ReadValue("ProxyRequiresAuthentication", False))
        End Get
        Set(value As Boolean)
            WriteValue("ProxyRequiresAuthentication", value)
        End Set
    End Property

    ''' <summary>
    ''' Username for the proxy; empty to use the current user logon credentials
    ''' </summary>
    Public Property ProxyUsername As String
        Get
            Return CStr(ReadValue("ProxyUsername", String.Empty))
        End Get
        Set(value As String)
            WriteValue("ProxyUsername", value)
        End Set
    End Property

    Public Property ProxyPassword As String
        Get
            Return CStr(ReadValue("ProxyPassword", String.Empty))
        End Get
        Set(value As String)
            WriteValue("ProxyPassword", value)
        End Set
    End Property

    Public Property ProxyDomain As String
        Get
            Return CStr(ReadValue("ProxyDomain", String.Empty))
        End Get
        Set(value As String)
            WriteValue("ProxyDomain", value)
        End Set
    End Property

    ''' <summary>
    ''' Version of a product that the user chose not to be prompted about again
    ''' </summary>
    Public Property IgnoredVersion(ByVal ProductID As String) As String
        Get
            Return CStr(ReadValue(ProductID, String.Empty, "\IgnoredUpdates"))
        End Get
        Set(value As String)
            WriteValue(ProductID, value, "\IgnoredUpdates")
        End Set
    End Property

End Module
