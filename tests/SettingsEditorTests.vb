''' <summary>
''' Checks the proxy settings in SettingsEditor against the registry, and that DownloadUpdate uses
''' them. RegistryTest empties the settings key before each test, so reads start from the defaults,
''' and it restores the key afterwards.
''' </summary>
Public Class SettingsEditorTests
    Inherits RegistryTest

    <Fact>
    Public Sub SettingsReadBackAsSavedWithDefaultsWhereNothingIsStored()
        Assert.Equal(String.Empty, SettingsEditor.ProxyServer)
        Assert.Equal(8080, SettingsEditor.ProxyPort)
        Assert.False(SettingsEditor.ProxyRequiresAuthentication)
        Assert.Equal(String.Empty, SettingsEditor.ProxyUsername)
        Assert.Equal(String.Empty, SettingsEditor.ProxyPassword)
        Assert.Equal(String.Empty, SettingsEditor.ProxyDomain)

        ' The first setter creates the key through CreateSubKey, and each later getter reopens it,
        ' so the values below come back from the registry rather than from memory.
        SettingsEditor.ProxyPort = 3128
        SettingsEditor.ProxyServer = "proxy.local"
        SettingsEditor.ProxyRequiresAuthentication = True
        SettingsEditor.ProxyUsername = "user"
        SettingsEditor.ProxyPassword = "secret"
        SettingsEditor.ProxyDomain = "OFFICE"

        Assert.Equal("proxy.local", SettingsEditor.ProxyServer)
        Assert.Equal(3128, SettingsEditor.ProxyPort)
        Assert.True(SettingsEditor.ProxyRequiresAuthentication)
        Assert.Equal("user", SettingsEditor.ProxyUsername)
        Assert.Equal("secret", SettingsEditor.ProxyPassword)
        Assert.Equal("OFFICE", SettingsEditor.ProxyDomain)
    End Sub

    <Fact>
    Public Sub DownloadGoesThroughTheProxyWithItsCredentials()
        Dim Body As Byte() = Encoding.ASCII.GetBytes("PK update")
        Dim FilePath As String = Path.Combine(TempFolder, "SampleApp.zip")
        Dim Seen As New List(Of String)
        Using Proxy As New TestServer("http://*",
            Sub(Context)
                ' The first request carries no credentials and gets 407 with a Basic challenge.
                ' The client then resends it with Proxy-Authorization, so Seen ends with the
                ' authorized request.
                Dim Authorization As String = Context.Request.Headers("Proxy-Authorization")
                Seen.Add(Context.Request.RawUrl & " " & Authorization)
                If Authorization Is Nothing Then
                    Context.Response.StatusCode = 407
                    Context.Response.AddHeader("Proxy-Authenticate", "Basic realm=""proxy""")
                Else
                    TestServer.Send(Context, Body)
                End If
            End Sub)
            ' A non-blank server makes CreateWebClient route through a WebProxy on Proxy.Port.
            ' With authentication required and a username set, it uses a NetworkCredential instead
            ' of default credentials.
            SettingsEditor.ProxyServer = "127.0.0.1"
            SettingsEditor.ProxyPort = Proxy.Port
            SettingsEditor.ProxyRequiresAuthentication = True
            SettingsEditor.ProxyUsername = "user"
            SettingsEditor.ProxyPassword = "secret"

            UpdateManager.DownloadUpdate("http://updates.invalid/SampleApp.zip", FilePath)
        End Using

        Assert.Equal(Body, File.ReadAllBytes(FilePath))
        ' RegistryTest cleared ProxyDomain, so the Basic credential holds only the username and
        ' password. The proxy sees the full target address as the raw URL.
        Assert.Equal("http://updates.invalid/SampleApp.zip Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("user:secret")), Seen.Last())
    End Sub

End Class
