Imports System.Windows.Media

Namespace Request

    ''' <summary>
    ''' Een regel van de lijst met beelden: een foto (ListBoxPicture_URL_FullPath gelijk aan
    ''' Source_URL_FullPath) of een video met een aparte miniatuur.
    ''' </summary>
    Public Class CurrentPicture
        Public Property ListBoxPicture_URL_FullPath As String
        Public Property Source_URL_FullPath As String
        Public Property Type As String
        Public Property CurrentImage As ImageSource

        ''' <summary>
        ''' De bestandsnaam die de lijst toont, bijvoorbeeld "MeldaVik_Snapshot_2026_12_15_1.bmp".
        ''' </summary>
        Public ReadOnly Property Filename As String
            Get
                Return IO.Path.GetFileName(Source_URL_FullPath)
            End Get
        End Property
    End Class

End Namespace
