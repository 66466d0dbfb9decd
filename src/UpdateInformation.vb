''' <summary>
''' A product's update information, read with XmlSerializer from its file on the update server
''' </summary>
Public Class UpdateInformation

    ''' <summary>
    ''' Latest version of the product, such as 1.2.0.0
    ''' </summary>
    Public Property LatestVersion As String

    ''' <summary>
    ''' Address of the ZIP file of the latest version
    ''' </summary>
    Public Property DownloadUrl As String

    ''' <summary>
    ''' Features of each version
    ''' </summary>
    Public Property NewFeatures As New List(Of NewFeature)

End Class
