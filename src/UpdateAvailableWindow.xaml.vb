' Presents an available update and lets the user either skip it or download it. The caller must
' set Manager, NewVersionDetails and HideDoNotPromptInFutureChk before the window loads, because
' Window_Loaded reads them to fill the labels and the list of features newer than the installed
' version. A download runs UpdateManager.DownloadUpdate on a background thread. That thread
' reports back through DownloadUpdateFinished, which re-invokes itself on the UI thread to
' re-enable the window and show the outcome.
Imports System.IO
Imports System.Threading
Imports System.Windows

''' <summary>
''' Interaction logic for UpdateAvailableWindow.xaml
''' </summary>
Partial Public Class UpdateAvailableWindow
    Inherits Window

    Friend Property Manager As UpdateManager
    Friend Property NewVersionDetails As UpdateInformation
    ''' <summary>
    ''' When True, Window_Loaded collapses the "do not prompt" checkbox, so this window offers no
    ''' way to ignore the update.
    ''' </summary>
    Friend Property HideDoNotPromptInFutureChk As Boolean

    Private Sub NotNowBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NotNowBtn.Click

        ' IsChecked is nullable, so comparing it with True treats an unset state as unchecked.
        If NotAgainChk.IsChecked = True Then

            Try

                Manager.MarkUpdateAsIgnored(NewVersionDetails.LatestVersion)

            Catch ex As Exception
                MessageBox.Show("Error marking update as ignored: " & ex.Message, "Unexpected Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If

        ' Setting DialogResult closes the dialog and returns False to the ShowDialog caller, even
        ' if marking the update as ignored failed.
        DialogResult = False
        Return

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Try

            If Me.HideDoNotPromptInFutureChk = True Then
                NotAgainChk.Visibility = Windows.Visibility.Collapsed
            End If

            CurrentVersionLbl.Text = Me.Manager.CurrentVersion.ToString
            NewVersionLbl.Text = Me.NewVersionDetails.LatestVersion.ToString
            If String.IsNullOrEmpty(Me.Manager.ProductName) Then
                ProductLbl.Text = Me.Manager.ProductID
            Else
                ProductLbl.Text = Me.Manager.ProductName
            End If

            Dim NewVersionFeatures As New List(Of String)
            For Each NewFeature As NewFeature In Me.NewVersionDetails.NewFeatures
                ' Only features strictly newer than the installed version are listed. For example,
                ' with current version 1.2.0, a 1.3 entry is shown but a 1.2.0 entry is not. An
                ' unparsable version string throws into the Catch, which leaves the list unfilled.
                If New Version(NewFeature.Version) > Me.Manager.CurrentVersion Then
                    NewVersionFeatures.Add(NewFeature.Details)
                End If
            Next

            UpdateListBox.ItemsSource = NewVersionFeatures

        Catch ex As Exception

            MessageBox.Show("Error setting up window: " & ex.Message, "Unexpected Error", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    Private Sub DownloadBtn_Click(sender As Object, e As RoutedEventArgs) Handles DownloadBtn.Click

        Dim SaveBox As New DownloadUpdateWindow

        ' Without a product ID, the suggested name is the URL's last segment, so ".../app-2.0.zip"
        ' gives "app-2.0.zip".
        If String.IsNullOrEmpty(Manager.ProductID) Then
            SaveBox.FileName = Path.GetFileName(Me.NewVersionDetails.DownloadUrl)
        Else
            SaveBox.FileName = Manager.ProductID & ".zip"
        End If

        If SaveBox.ShowDialog() = True Then

            ' The window stays disabled until DownloadUpdateFinished runs, which blocks a second
            ' download from being started.
            Me.IsEnabled = False
            ProgBar.Visibility = Windows.Visibility.Visible

            Dim DownloadThread As New Thread(AddressOf DownloadUpdate)
            ' As a background thread, it will not keep the process alive if the application exits
            ' mid-download.
            DownloadThread.IsBackground = True
            DownloadThread.Start(SaveBox.SelectedPath)

        End If

    End Sub

    Private Sub DownloadUpdate(ByVal FilePath As Object)

        Dim ErrMsg As String = String.Empty

        Try

            UpdateManager.DownloadUpdate(Me.NewVersionDetails.DownloadUrl, CStr(FilePath))

        Catch ex As Exception
            ErrMsg = ex.Message
        Finally
            ' Finally ensures the window is always restored, with an empty message meaning
            ' success.
            DownloadUpdateFinished(ErrMsg)
        End Try

    End Sub

    Private Sub DownloadUpdateFinished(ByVal ErrorMessage As String)

        If Me.CheckAccess Then

            Me.IsEnabled = True
            ProgBar.Visibility = Windows.Visibility.Hidden

            If String.IsNullOrEmpty(ErrorMessage) Then

                MessageBox.Show("The latest update has been downloaded successfully. Please close the application when convenient, then extract and run the installer files from the ZIP file that was downloaded", "Update Download Complete", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Me.Close()

            Else

                MessageBox.Show("The following error was encountered whilst attempting to download the latest update: " & ErrorMessage, "Error Downloading Update", MessageBoxButton.OK, MessageBoxImage.Error)

            End If

        Else

            ' The call arrives from the download thread, so it is marshalled to the UI thread,
            ' where the re-entered call passes CheckAccess.
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf DownloadUpdateFinished), ErrorMessage)

        End If

    End Sub

End Class
