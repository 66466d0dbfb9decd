' Loading the window starts a background thread that asks Manager whether an update is available,
' so the UI stays responsive. The result, or the exception's message, is passed back to the UI
' thread through the Dispatcher. On the UI thread, DialogResult is set to True only when the check
' succeeded and found an update. Otherwise a message box is shown and DialogResult is set to
' False. Manager must be assigned before the window loads, because the thread dereferences it.
Imports System.Threading

''' <summary>
''' Window providing UI for Checking for updates
''' </summary>
''' <remarks></remarks>
Public Class CheckingForUpdatesWindow

    ''' <summary>
    ''' UpdateManager used to perform the check for updates
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Manager As UpdateManager

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim CheckThread As New Thread(AddressOf CheckForUpdates)
        ' As a background thread it does not keep the process alive if the application exits
        ' during a slow check.
        CheckThread.IsBackground = True
        CheckThread.Start()
    End Sub

    Private Sub CheckForUpdates()

        Dim ErrorMessage As String = String.Empty
        Dim UpdateAvailable As Boolean = False

        Try
            UpdateAvailable = Manager.IsUpdateAvailable(True)
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            ' Running in Finally guarantees the UI is told the outcome on both success and
            ' failure, and Invoke blocks this thread until CheckFinished has run on the UI thread.
            Dispatcher.Invoke(New Action(Of String, Boolean)(AddressOf CheckFinished), ErrorMessage, UpdateAvailable)
        End Try

    End Sub

    Private Sub CheckFinished(ByVal ErrorMessage As String, ByVal UpdateAvailable As Boolean)

        ' The window may have been closed while the check ran, so the UI is only touched if the
        ' window is still loaded.
        If IsLoaded = True Then
            ProgBar.IsIndeterminate = False

            If String.IsNullOrEmpty(ErrorMessage) Then
                If UpdateAvailable Then
                    DialogResult = True
                Else
                    MessageBox.Show("No updates available. You are running the latest version of this application", "No Updates Available", MessageBoxButton.OK, MessageBoxImage.Information)
                    DialogResult = False
                End If
            Else
                MessageBox.Show("Error checking for updates: " & ErrorMessage, "Error Checking For Updates", MessageBoxButton.OK, MessageBoxImage.Error)
                DialogResult = False
            End If

        End If

    End Sub

End Class
