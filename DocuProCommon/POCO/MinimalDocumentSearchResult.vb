Namespace POCO
    ''' <summary>
    ''' Only the id and number of a document returned by a search.
    ''' </summary>
    Public Class MinimalDocumentSearchResult
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
    End Class
End Namespace
