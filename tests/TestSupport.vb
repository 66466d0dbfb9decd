' Tests that touch the registry must not run in parallel with each other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test an empty settings key and a folder of its own, and puts back what the key held
''' before it ran.
''' </summary>
Public MustInherit Class RegistryTest
    Implements IDisposable

    Private Const SettingsKey As String = "Software\Prinovan\Updater"
    Private ReadOnly SavedValues As New List(Of Tuple(Of String, String, Object, RegistryValueKind))
    Protected ReadOnly TempFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly ParentKeyExisted As Boolean = Registry.CurrentUser.OpenSubKey("Software\Prinovan") IsNot Nothing

    Protected Sub New()
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey)
            If Key IsNot Nothing Then SaveValues(Key, String.Empty)
        End Using
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
    End Sub

    Private Sub SaveValues(ByVal Key As RegistryKey, ByVal SubKey As String)
        For Each Name As String In Key.GetValueNames()
            SavedValues.Add(Tuple.Create(SubKey, Name, Key.GetValue(Name), Key.GetValueKind(Name)))
        Next
        For Each Name As String In Key.GetSubKeyNames()
            Using Child As RegistryKey = Key.OpenSubKey(Name)
                SaveValues(Child, SubKey & "\" & Name)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(TempFolder, True)
        Registry.CurrentUser.DeleteSubKeyTree(If(ParentKeyExisted, SettingsKey, "Software\Prinovan"), False)
        For Each Saved In SavedValues
            Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey & Saved.Item1)
                Key.SetValue(Saved.Item2, Saved.Item3, Saved.Item4)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Writes an update information file and returns its file:// address.
    ''' </summary>
    Protected Function WriteUpdateInformation(ByVal LatestVersion As String) As String
        Dim FilePath As String = Path.Combine(TempFolder, "SampleApp.xml")
        File.WriteAllText(FilePath, "<UpdateInformation><LatestVersion>" & LatestVersion & "</LatestVersion>" &
            "<DownloadUrl>http://127.0.0.1:8000/SampleApp.zip</DownloadUrl><NewFeatures>" &
            "<NewFeature><Version>1.1.0.0</Version><Details>Export to CSV</Details></NewFeature>" &
            "<NewFeature><Version>" & LatestVersion & "</Version><Details>Dark theme</Details></NewFeature>" &
            "</NewFeatures></UpdateInformation>")
        Return New Uri(FilePath).AbsoluteUri
    End Function

End Class

''' <summary>
''' HTTP listener on a free port of this machine that answers every request through Respond.
''' </summary>
Friend NotInheritable Class TestServer
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener
    Friend ReadOnly Port As Integer

    ''' <param name="Prefix">http://127.0.0.1 or, for a proxy, whose requests name other hosts, http://*</param>
    Friend Sub New(ByVal Prefix As String, ByVal Respond As Action(Of HttpListenerContext))
        Dim PortFinder As New Sockets.TcpListener(IPAddress.Loopback, 0)
        PortFinder.Start()
        Port = CType(PortFinder.LocalEndpoint, IPEndPoint).Port
        PortFinder.Stop()
        Listener.Prefixes.Add(Prefix & ":" & Port & "/")
        Listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Try
                    While True
                        Dim Context As HttpListenerContext = Listener.GetContext()
                        Respond(Context)
                        Context.Response.Close()
                    End While
                Catch ex As HttpListenerException
                    ' The listener was stopped.
                Catch ex As ObjectDisposedException
                End Try
            End Sub)
    End Sub

    Friend Shared Sub Send(ByVal Context As HttpListenerContext, ByVal Body As Byte())
        Context.Response.OutputStream.Write(Body, 0, Body.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

End Class
