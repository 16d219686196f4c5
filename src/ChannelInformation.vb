''' <summary>
''' Plain data holder for a channel's preferred name, description and attached object.
''' </summary>
Public Class ChannelInformation
    Public Property PreferredName As String
    Public Property Description As String
    Public Property Tag As Object
End Class
