Namespace Reports.POCO
    ''' <summary>
    ''' A document with its count of legals and how many of them were auto-indexed.
    ''' </summary>
    Public Class AutoIndexDocument
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property RecordDate As Date?
        Public Property LegalCount As Integer
        Public Property AutoIndexedLegalCount As Integer
    End Class
End Namespace
