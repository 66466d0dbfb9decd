' Everything here is compiled only when the project's _MyType is not "Empty". It adds
' My.Application, My.Computer, My.User, My.Log and My.Windows to the My namespace for a WPF
' project. All but Application are held in ThreadSafeObjectProvider fields and obtained through
' GetInstance. My.Windows exposes one default instance for each of the four windows, built on
' first read by Create__Instance__. Setting a window property to Nothing makes the next read build
' a fresh window.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object lazily the first time GetInstance is called, and the
        ''' matching property below is the only reader.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Casts the running WPF Application to the project's own Application class, so it
                ' fails if Application.Current is of some other type.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns a collection of Window objects that can be used to track or access open windows within the application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' The same MyWindows object backs every My.Windows.X access through this provider,
                ' so the window fields below persist between reads.
                Return s_Windows.GetInstance()
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
         Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' ThreadStatic fields are not initialised per thread, so this starts as Nothing on
            ''' every thread and is created lazily in Create__Instance__. Keys are window types
            ''' currently under construction on this thread.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Backing field for the default instance; the getter below fills it on first read, and
            ''' assigning Nothing through the setter empties it.
            ''' </summary>
            Public m_CheckingForUpdatesWindow As CheckingForUpdatesWindow
            Public Property CheckingForUpdatesWindow() As CheckingForUpdatesWindow
                Get
                    ' Returns the cached window, or constructs and caches one if the field is
                    ' Nothing.
                    Me.m_CheckingForUpdatesWindow = Create__Instance__(Of CheckingForUpdatesWindow)(Me.m_CheckingForUpdatesWindow)
                    Return Me.m_CheckingForUpdatesWindow
                End Get
                Set(ByVal value As CheckingForUpdatesWindow)
                    ' Assigning the current value is a no-op; this includes assigning Nothing when
                    ' no window has been created yet.
                    If value Is Me.m_CheckingForUpdatesWindow Then Return
                    If value Is Nothing Then
                        ' Only drops the reference, so the next read constructs a new window; the
                        ' old window is not closed.
                        Me.Dispose__Instance__(Of CheckingForUpdatesWindow)(Me.m_CheckingForUpdatesWindow)
                        Return
                    End If
                    ' Any other window cannot be installed as the default instance.
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            Public m_DownloadUpdateWindow As DownloadUpdateWindow
            Public Property DownloadUpdateWindow() As DownloadUpdateWindow
                Get
                    ' Same create-on-read pattern as CheckingForUpdatesWindow above.
                    Me.m_DownloadUpdateWindow = Create__Instance__(Of DownloadUpdateWindow)(Me.m_DownloadUpdateWindow)
                    Return Me.m_DownloadUpdateWindow
                End Get
                Set(ByVal value As DownloadUpdateWindow)
                    If value Is Me.m_DownloadUpdateWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of DownloadUpdateWindow)(Me.m_DownloadUpdateWindow)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            Public m_ProxyConfigWindow As ProxyConfigWindow
            Public Property ProxyConfigWindow() As ProxyConfigWindow
                Get
                    ' Same create-on-read and reset-to-Nothing rules as the other window
                    ' properties.
                    Me.m_ProxyConfigWindow = Create__Instance__(Of ProxyConfigWindow)(Me.m_ProxyConfigWindow)
                    Return Me.m_ProxyConfigWindow
                End Get
                Set(ByVal value As ProxyConfigWindow)
                    If value Is Me.m_ProxyConfigWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of ProxyConfigWindow)(Me.m_ProxyConfigWindow)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            Public m_UpdateAvailableWindow As UpdateAvailableWindow
            Public Property UpdateAvailableWindow() As UpdateAvailableWindow
                Get
                    ' Same create-on-read and reset-to-Nothing rules as the other window
                    ' properties.
                    Me.m_UpdateAvailableWindow = Create__Instance__(Of UpdateAvailableWindow)(Me.m_UpdateAvailableWindow)
                    Return Me.m_UpdateAvailableWindow
                End Get
                Set(ByVal value As UpdateAvailableWindow)
                    If value Is Me.m_UpdateAvailableWindow Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of UpdateAvailableWindow)(Me.m_UpdateAvailableWindow)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' Example: if the CheckingForUpdatesWindow constructor reads
                    ' My.Windows.CheckingForUpdatesWindow, the field is still Nothing and the type
                    ' is already in the table. This check then throws instead of starting a
                    ' second, recursive construction.
                    If s_WindowBeingCreated IsNot Nothing AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    End If
                    If s_WindowBeingCreated Is Nothing Then
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' T is recorded while New T() runs so that such a reentrant read hits the
                    ' check above.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The Finally removes the type even when the constructor throws. Otherwise a
                    ' later read on this thread would wrongly report a window still being created.
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                End If
                ' A non-Nothing instance is returned as is, so repeated reads yield the same
                ' window.
                Return instance
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Window)(ByRef instance As T)
                ' ByRef makes this assignment clear the caller's backing field itself rather than
                ' a copy of the reference.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                ' Public parameterless constructor so the ThreadSafeObjectProvider of MyWindows
                ' can create it.
                MyBase.New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' These overrides only forward to Object, and EditorBrowsable Never keeps them out
                ' of IntelliSense on My.Windows.
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Shadows GetType so it reports MyWindows directly.
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class

    End Module

End Namespace

#End If
