Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore

Partial Public Class RelatedDocumentProcessor
    ''' <summary>For each of the documents, those it relates to.</summary>
    Public Function GetRelatedToDocumentsByDocumentId(documentIds As List(Of Integer)) As List(Of RelatedDocumentReportItem)
        Using context = CreateContext()
            ' The ids are sent as one array parameter for ANY. Rows are sorted by source document
            ' id and then by related number, with the number read from documents rather than from
            ' related_documents. A document with no links produces no rows.
            Return context.Database.SqlQuery(Of RelatedDocumentReportItem)($"
SELECT rd.document_id, d.document_id AS related_document_id, d.document_number AS related_document_number
FROM related_documents rd JOIN documents d ON d.document_id = rd.related_id WHERE rd.document_id = ANY({documentIds.ToArray()}) ORDER BY 1, 3").ToList()
        End Using
    End Function

    ''' <summary>For each of the documents, those that relate to it.</summary>
    Public Function GetRelatedFromDocumentsByDocumentId(documentIds As List(Of Integer)) As List(Of RelatedDocumentReportItem)
        Using context = CreateContext()
            ' This mirrors the query above with the join reversed: the target id is returned as
            ' document_id and the linking document as the related one.
            Return context.Database.SqlQuery(Of RelatedDocumentReportItem)($"
SELECT rd.related_id AS document_id, d.document_id AS related_document_id, d.document_number AS related_document_number
FROM related_documents rd JOIN documents d ON d.document_id = rd.document_id WHERE rd.related_id = ANY({documentIds.ToArray()}) ORDER BY 1, 3").ToList()
        End Using
    End Function
End Class
