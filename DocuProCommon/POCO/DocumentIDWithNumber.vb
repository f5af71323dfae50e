Namespace POCO
    Public Class DocumentIDWithNumber
        ''' <summary>
        ''' Pairs the numeric document id with the document number text.
        ''' </summary>
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
    End Class
End Namespace
