Imports DocuProCommon.Entities

Partial Public Class RelatedDocumentProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Related Documents "
    Public Sub AddRelatedDocumentEntity(relatedDocument As RelatedDocumentEntity)
        Using context = CreateContext()
            ' Nothing here checks for an existing pair. RelatedExists matches DocumentId and
            ' RelatedId exactly as given, not the reverse pair.
            context.RelatedDocuments.Add(relatedDocument)
            context.SaveChanges()
        End Using
    End Sub

    Public Function RelatedExists(documentId As Integer, relatedId As Integer) As Boolean
        Using context = CreateContext()
            Return context.RelatedDocuments.Any(Function(r) r.DocumentId = documentId AndAlso r.RelatedId = relatedId)
        End Using
    End Function

    Public Sub RemoveRelatedDocumentRecord(documentId As Integer, relatedDocNumber As String)
        Using context = CreateContext()
            ' Rows are matched on the stored RelatedDocumentNumber, not on RelatedId. Every
            ' matching row is removed, and when none match, SaveChanges writes nothing.
            context.RelatedDocuments.RemoveRange(context.RelatedDocuments.Where(Function(r) r.DocumentId = documentId AndAlso r.RelatedDocumentNumber = relatedDocNumber))
            context.SaveChanges()
        End Using
    End Sub
#End Region
End Class
