Namespace Reports.POCO
    Public Class FeeAndReceptionReportDocument
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property RecordedDate As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property NumberOfPages As Integer?
        Public Property CustomerName As String
        Public Property DepartmentName As String
        Public Property BookTypeName As String
        ''' <summary>The instrument names, comma separated.</summary>
        Public Property Instruments As String
        ''' <summary>Sum of the receipt items charged for the document.</summary>
        Public Property Fees As Decimal
    End Class
End Namespace
