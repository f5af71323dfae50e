Namespace Reports.POCO
    ''' <summary>
    ''' One document row for the fee and reception report; its instruments are held as one string,
    ''' and the record date and page count may be Nothing.
    ''' </summary>
    Public Class FeeAndReceptionReportIntermediateItem
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property RecordDate As Date?
        Public Property NumberOfPages As Integer?
        Public Property CustomerName As String
        Public Property Instruments As String
        Public Property Fees As Decimal
    End Class
End Namespace
