''' <summary>
''' Checks for an update as a host program would, without the windows.
''' Arguments: update information URL, product ID, current version and, optionally, a ZIP path.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer

        Dim Manager As New UpdateManager With {.UpdateUrl = Args(0), .ProductID = Args(1), .CurrentVersion = New Version(Args(2))}

        Try
            If Not Manager.IsUpdateAvailable(True) Then
                Console.WriteLine("No updates available. You are running the latest version of this application")
                Return 0
            End If
        Catch ex As Exception
            Console.WriteLine("Error checking for updates: " & ex.Message)
            Return 1
        End Try

        Console.WriteLine("New version: " & Manager.NewVersionDetails.LatestVersion)
        For Each Feature As NewFeature In Manager.NewVersionDetails.NewFeatures
            Console.WriteLine(Feature.Version & ": " & Feature.Details)
        Next

        If Args.Length > 3 Then
            UpdateManager.DownloadUpdate(Manager.NewVersionDetails.DownloadUrl, Args(3))
            Console.WriteLine("Update downloaded to " & Args(3))
        End If
        Return 0

    End Function

End Module
