Namespace Entities
    Public Class RelatedDocumentEntity
        Public Property RelatedDocumentId As Integer
        Public Property DocumentId As Integer
        ''' <summary>Id of the document that is related to DocumentId.</summary>
        Public Property RelatedId As Integer
        Public Property RelatedDocumentNumber As String
    End Class
End Namespace
