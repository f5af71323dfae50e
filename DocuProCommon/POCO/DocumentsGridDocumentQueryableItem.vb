Namespace POCO
    ''' <summary>
    ''' Carries DepartmentId and a real nullable RecordDate, unlike the string date in
    ''' DocumentsGridDocument.
    ''' </summary>
    Public Class DocumentsGridDocumentQueryableItem
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property DepartmentId As Integer
        Public Property RecordDate As Date?
    End Class
End Namespace
