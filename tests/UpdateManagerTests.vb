Public Class UpdateManagerTests
    Inherits RegistryTest

    <Fact>
    Public Sub CheckFindsANewerVersionAndReadsWhatIsNew()
        Dim Url As String = WriteUpdateInformation("1.2.0.0")

        Dim Manager As New UpdateManager With {.UpdateUrl = Url, .ProductID = "SampleApp", .CurrentVersion = New Version(1, 0, 0, 0)}
        Assert.True(Manager.IsUpdateAvailable(True))
        Assert.Equal("1.2.0.0", Manager.NewVersionDetails.LatestVersion)
        Assert.Equal("http://127.0.0.1:8000/SampleApp.zip", Manager.NewVersionDetails.DownloadUrl)
        Assert.Equal({"1.1.0.0: Export to CSV", "1.2.0.0: Dark theme"},
                     Manager.NewVersionDetails.NewFeatures.Select(Function(Feature) Feature.Version & ": " & Feature.Details))

        ' The comparison is <=, so an equal version counts as no update.
        Manager.CurrentVersion = New Version(1, 2, 0, 0)
        Assert.False(Manager.IsUpdateAvailable(True))
    End Sub

    <Fact>
    Public Sub IgnoredVersionIsSkippedOnlyByAutomaticChecksOfThatProduct()
        Dim Url As String = WriteUpdateInformation("1.2.0.0")
        Dim Manager As New UpdateManager With {.UpdateUrl = Url, .ProductID = "SampleApp", .CurrentVersion = New Version(1, 0, 0, 0)}
        Dim OtherProduct As New UpdateManager With {.UpdateUrl = Url, .ProductID = "OtherApp", .CurrentVersion = New Version(1, 0, 0, 0)}
        Assert.True(Manager.IsUpdateAvailable(False))

        ' The version is stored under IgnoredUpdates by product ID. It is consulted only when
        ' IncludeIgnored is False, and OtherApp has no entry of its own.
        Manager.MarkUpdateAsIgnored("1.2.0.0")

        Assert.False(Manager.IsUpdateAvailable(False))
        Assert.True(Manager.IsUpdateAvailable(True))
        Assert.True(OtherProduct.IsUpdateAvailable(False))
    End Sub

    <Fact>
    Public Sub CheckOfAnAddressThatServesNothingThrows()
        ' OpenRead fails before any version or product ID is used, so ProductID can stay unset.
        Dim Manager As New UpdateManager With {.UpdateUrl = New Uri(Path.Combine(TempFolder, "Missing.xml")).AbsoluteUri, .CurrentVersion = New Version(1, 0, 0, 0)}
        Assert.ThrowsAny(Of WebException)(Function() Manager.IsUpdateAvailable(True))
    End Sub

    <Fact>
    Public Sub DownloadSavesWhatIsServed()
        Dim Body As Byte() = Encoding.ASCII.GetBytes("PK update")
        Dim FilePath As String = Path.Combine(TempFolder, "SampleApp.zip")
        ' The listener answers every request with Body, whatever the path.
        Using Server As New TestServer("http://127.0.0.1", Sub(Context) TestServer.Send(Context, Body))
            UpdateManager.DownloadUpdate("http://127.0.0.1:" & Server.Port & "/SampleApp.zip", FilePath)
        End Using
        Assert.Equal(Body, File.ReadAllBytes(FilePath))
    End Sub

End Class
