''' <summary>
''' Checks a product's update server for a newer version, shows it to the user and downloads it
''' </summary>
Public Class UpdateManager

    ''' <summary>
    ''' ID of the product; the ignored version is kept under it
    ''' </summary>
    Public Property ProductID As String

    ''' <summary>
    ''' Name of the product shown to the user; the ID is shown where it is empty
    ''' </summary>
    Public Property ProductName As String

    ''' <summary>
    ''' Version of the product that is running
    ''' </summary>
    Public Property CurrentVersion As Version

    ''' <summary>
    ''' Address of the product's update information file
    ''' </summary>
    Public Property UpdateUrl As String

    ''' <summary>
    ''' Update information read by the last call to IsUpdateAvailable
    ''' </summary>
    Public Property NewVersionDetails As UpdateInformation

    ''' <summary>
    ''' Checks for an update and shows the windows for it. A check the user asked for shows its
    ''' progress and any error; an automatic check shows a window only when there is an update
    ''' that the user has not ignored, and only logs an error.
    ''' </summary>
    Public Sub CheckForUpdates(ByVal Owner As Window, ByVal UserInitiated As Boolean)

        If UserInitiated Then
            Dim CheckingWindow As New CheckingForUpdatesWindow With {.Manager = Me, .Owner = Owner}
            If CheckingWindow.ShowDialog() <> True Then Return
        Else
            Try
                If Not IsUpdateAvailable(False) Then Return
            Catch ex As Exception
                Log.WriteDebugEntry("Error checking for updates: " & ex.Message)
                Return
            End Try
        End If

        Dim AvailableWindow As New UpdateAvailableWindow With {.Manager = Me, .NewVersionDetails = NewVersionDetails, .HideDoNotPromptInFutureChk = UserInitiated, .Owner = Owner}
        AvailableWindow.ShowDialog()

    End Sub

    ''' <summary>
    ''' Reads the update information into NewVersionDetails and tells whether its latest version
    ''' is newer than the current one and, unless IncludeIgnored, not the version ignored for
    ''' this product
    ''' </summary>
    Public Function IsUpdateAvailable(ByVal IncludeIgnored As Boolean) As Boolean

        Using Client As WebClient = CreateWebClient(), Stream As Stream = Client.OpenRead(UpdateUrl)
            NewVersionDetails = CType(New XmlSerializer(GetType(UpdateInformation)).Deserialize(Stream), UpdateInformation)
        End Using

        If New Version(NewVersionDetails.LatestVersion) <= CurrentVersion Then Return False
        Return IncludeIgnored OrElse NewVersionDetails.LatestVersion <> SettingsEditor.IgnoredVersion(ProductID)

    End Function

    ''' <summary>
    ''' Keeps the version so that automatic checks do not prompt about it again
    ''' </summary>
    Public Sub MarkUpdateAsIgnored(ByVal LatestVersion As String)
        SettingsEditor.IgnoredVersion(ProductID) = LatestVersion
    End Sub

    ''' <summary>
    ''' Saves what Url serves to FilePath
    ''' </summary>
    Public Shared Sub DownloadUpdate(ByVal Url As String, ByVal FilePath As String)
        Using Client As WebClient = CreateWebClient()
            Client.DownloadFile(Url, FilePath)
        End Using
    End Sub

    ''' <summary>
    ''' Web client that goes through the proxy server in the settings, where one is named
    ''' </summary>
    Private Shared Function CreateWebClient() As WebClient

        Dim Client As New WebClient
        Dim ProxyServer As String = SettingsEditor.ProxyServer

        If Not String.IsNullOrWhiteSpace(ProxyServer) Then
            Dim Proxy As New WebProxy(ProxyServer, SettingsEditor.ProxyPort)
            If SettingsEditor.ProxyRequiresAuthentication Then
                Dim ProxyUsername As String = SettingsEditor.ProxyUsername
                If String.IsNullOrWhiteSpace(ProxyUsername) Then
                    Proxy.UseDefaultCredentials = True
                Else
                    Proxy.Credentials = New NetworkCredential(ProxyUsername, SettingsEditor.ProxyPassword, SettingsEditor.ProxyDomain)
                End If
            End If
            Client.Proxy = Proxy
        End If

        Return Client

    End Function

End Class
