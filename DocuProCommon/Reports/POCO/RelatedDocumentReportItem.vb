Namespace Reports.POCO
    ''' <summary>A document and one document related to it (in either direction).</summary>
    Public Class RelatedDocumentReportItem
        Public Property DocumentId As Integer
        Public Property RelatedDocumentId As Integer
        Public Property RelatedDocumentNumber As String
    End Class
End Namespace
