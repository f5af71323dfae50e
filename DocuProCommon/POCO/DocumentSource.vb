Namespace POCO
    ''' <summary>
    ''' A document source: a numeric SourceId and a display Name.
    ''' </summary>
    Public Class DocumentSource
        Public Property SourceId As Integer
        Public Property Name As String
    End Class
End Namespace
