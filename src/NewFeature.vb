''' <summary>
''' A feature of a version of the product, as listed in the update information file
''' </summary>
Public Class NewFeature

    ''' <summary>
    ''' Version that brings the feature, such as 1.1.0.0
    ''' </summary>
    Public Property Version As String

    ''' <summary>
    ''' Description of the feature shown to the user
    ''' </summary>
    Public Property Details As String

End Class
