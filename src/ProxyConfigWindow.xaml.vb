' Code-behind for a WPF dialog that edits the proxy settings held by SettingsEditor. When the
' window loads, the controls are filled from the stored values. Toggling the check boxes and the
' radio button enables or disables nested panels. OK validates the input, writes the proxy fields
' back and closes the dialog with True, and Cancel closes it with False.
Imports System.Windows

Public Class ProxyConfigWindow
#Region "Init Methods"
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes the dialog and makes ShowDialog return False to its caller.
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If UseProxyChk.IsChecked Then
            ' IsNumeric accepts text such as "80.5", which CInt below rounds to 80. A number too
            ' large for Integer fails at CInt and is reported by the Catch block.
            If String.IsNullOrWhiteSpace(PortBox.Text) OrElse String.IsNullOrWhiteSpace(ProxyServerBox.Text) OrElse Not IsNumeric(PortBox.Text) Then
                MessageBox.Show("Please enter a valid proxy server name and port number or uncheck the option to use a proxy server", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            ElseIf AltCredRadio.IsChecked AndAlso String.IsNullOrWhiteSpace(UsernameBox.Text) Then
                MessageBox.Show("Please specify credentials or select the option to use current user logon credentials", "Invalid Credentials Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
        End If
        Try
            Log.WriteDebugEntry("Saving proxy settings...")
            ' Each branch assigns every credential field it governs, so values from an earlier
            ' save are not left behind.
            If Me.UseProxyChk.IsChecked Then
                SettingsEditor.ProxyPort = CInt(PortBox.Text)
                SettingsEditor.ProxyServer = ProxyServerBox.Text
                If Me.ProxyAuthChk.IsChecked Then
                    SettingsEditor.ProxyRequiresAuthentication = True
                    If Me.AltCredRadio.IsChecked Then
                        SettingsEditor.ProxyUsername = UsernameBox.Text
                        SettingsEditor.ProxyPassword = PassBox.Password
                        SettingsEditor.ProxyDomain = DomainBox.Text
                    Else
                        SettingsEditor.ProxyUsername = String.Empty
                        SettingsEditor.ProxyPassword = String.Empty
                        SettingsEditor.ProxyDomain = String.Empty
                    End If
                Else
                    SettingsEditor.ProxyUsername = String.Empty
                    SettingsEditor.ProxyPassword = String.Empty
                    SettingsEditor.ProxyDomain = String.Empty
                    SettingsEditor.ProxyRequiresAuthentication = False
                End If
            Else
                SettingsEditor.ProxyUsername = String.Empty
                SettingsEditor.ProxyPassword = String.Empty
                SettingsEditor.ProxyDomain = String.Empty
                ' With no proxy, the port is reset to 8080 and the server is emptied.
                ' Window_Loaded treats the empty server as "no proxy".
                SettingsEditor.ProxyPort = 8080
                SettingsEditor.ProxyRequiresAuthentication = False
                SettingsEditor.ProxyServer = String.Empty
            End If
            Log.WriteDebugEntry("Finished saving proxy settings successfully")
            ' DialogResult is set only after every write succeeds. If an exception occurs, the
            ' dialog stays open and shows the error.
            Me.DialogResult = True
        Catch ex As Exception
            Log.WriteDebugEntry("Error saving proxy settings to registry: " & ex.Message)
            MessageBox.Show("Error saving proxy settings to registry: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.WriteDebugEntry("Loading proxy settings from registry")
        Try
            ' Whether a proxy is in use is inferred from a non-blank server name, not from a
            ' stored flag.
            Me.UseProxyChk.IsChecked = Not String.IsNullOrWhiteSpace(SettingsEditor.ProxyServer)
            If Me.UseProxyChk.IsChecked Then
                Me.ProxyServerBox.Text = SettingsEditor.ProxyServer
                ' The stored port is converted to text implicitly for the text box.
                Me.PortBox.Text = SettingsEditor.ProxyPort
                Me.ProxyAuthChk.IsChecked = SettingsEditor.ProxyRequiresAuthentication
                ' When authentication is required but no user name is stored, AltCredRadio keeps
                ' its initial state and the credential boxes stay empty.
                If Me.ProxyAuthChk.IsChecked AndAlso Not String.IsNullOrWhiteSpace(SettingsEditor.ProxyUsername) Then
                    Me.AltCredRadio.IsChecked = True
                    Me.UsernameBox.Text = SettingsEditor.ProxyUsername
                    Me.PassBox.Password = SettingsEditor.ProxyPassword
                    Me.DomainBox.Text = SettingsEditor.ProxyDomain
                End If
            End If
            Log.WriteDebugEntry("Finished loading proxy settings successfully")
        Catch ex As Exception
            Log.WriteDebugEntry("Error loading proxy settings from registry: " & ex.Message)
            MessageBox.Show("Error loading proxy settings from registry: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub
#End Region
#Region "Click Event Methods"
    ''' <summary>
    ''' These enable/disable handlers do nothing while IsLoaded is False. Check changes made before
    ''' then leave each panel's enabled state as it was.
    ''' </summary>
    Private Sub UseProxyChk_Checked(sender As Object, e As RoutedEventArgs) Handles UseProxyChk.Checked
        If Me.IsLoaded Then Me.SecondLevelPanel.IsEnabled = True
    End Sub

    Private Sub UseProxyChk_Unchecked(sender As Object, e As RoutedEventArgs) Handles UseProxyChk.Unchecked
        If Me.IsLoaded Then Me.SecondLevelPanel.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The third-level panel follows the authentication check box.
    ''' </summary>
    Private Sub ProxyAuthChk_Checked(sender As Object, e As RoutedEventArgs) Handles ProxyAuthChk.Checked
        If Me.IsLoaded Then Me.ThirdLevelPanel.IsEnabled = True
    End Sub

    Private Sub ProxyAuthChk_Unchecked(sender As Object, e As RoutedEventArgs) Handles ProxyAuthChk.Unchecked
        If Me.IsLoaded Then Me.ThirdLevelPanel.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The credentials grid is enabled only while the alternate credentials option is selected.
    ''' </summary>
    Private Sub AltCredRadio_Checked(sender As Object, e As RoutedEventArgs) Handles AltCredRadio.Checked
        If Me.IsLoaded Then Me.CredentialsGrid.IsEnabled = True
    End Sub

    Private Sub AltCredRadio_Unchecked(sender As Object, e As RoutedEventArgs) Handles AltCredRadio.Unchecked
        If Me.IsLoaded Then Me.CredentialsGrid.IsEnabled = False
    End Sub
#End Region
End Class
