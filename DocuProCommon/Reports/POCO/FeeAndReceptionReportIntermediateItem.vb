Namespace Reports.POCO
    ''' <summary>One instrument of one document as read for the fee and reception report.</summary>
    Public Class FeeAndReceptionReportIntermediateItem
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property RecordedDate As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property NumberOfPages As Integer?
        Public Property CustomerName As String
        Public Property DepartmentName As String
        Public Property BookTypeName As String
        Public Property InstrumentName As String
        Public Property Fees As Decimal
    End Class
End Namespace
