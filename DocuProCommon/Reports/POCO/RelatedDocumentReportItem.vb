Namespace Reports.POCO
    ''' <summary>
    ''' Links a document id to a related document's id and number.
    ''' </summary>
    Public Class RelatedDocumentReportItem
        Public Property DocumentId As Integer
        Public Property RelatedDocumentId As Integer
        Public Property RelatedDocumentNumber As String
    End Class
End Namespace
