Imports Microsoft.Win32

''' <summary>
''' Window providing UI allowing the user to indicate where the zip file of the update should be saved
''' </summary>
''' <remarks></remarks>
Public Class DownloadUpdateWindow

    ''' <summary>
    ''' Name of the zip file for the update
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FileName As String

    ''' <summary>
    ''' Path selected by teh user for saving the update to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectedPath As String

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click

        Dim SaveDialog As New SaveFileDialog()
        SaveDialog.Filter = "ZIP Files (*.zip)|*.zip"
        If String.IsNullOrEmpty(FileName) = False Then SaveDialog.FileName = FileName

        ' ShowDialog returns Nothing or False on cancel, and both leave the path box unchanged.
        If SaveDialog.ShowDialog().GetValueOrDefault() Then
            PathBox.Text = SaveDialog.FileName
            ' A browsed file goes through the same check as a typed path and closes the dialog if
            ' it is valid.
            PathSelected()
        End If

    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        PathSelected()
    End Sub

    Private Sub PathSelected()

        ' Only checks for non-blank text ending in .zip in any case: "C:\Updates\App.ZIP" passes,
        ' "C:\Updates\App" fails.
        If String.IsNullOrWhiteSpace(PathBox.Text) OrElse PathBox.Text.EndsWith(".zip", StringComparison.CurrentCultureIgnoreCase) = False Then
            MessageBox.Show("Please enter the full path that you would like the ZIP file to be saved to (including the file name and .zip extension)", "Invalid Path Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            ' SelectedPath is set only on success; Cancel leaves it unchanged.
            SelectedPath = PathBox.Text
            DialogResult = True
        End If

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PathBox.Focus()
    End Sub

End Class
