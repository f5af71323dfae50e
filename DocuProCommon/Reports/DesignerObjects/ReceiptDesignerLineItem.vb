Namespace Reports.DesignerObjects
    ''' <summary>
    ''' One receipt line: its description, document number and amount.
    ''' </summary>
    Public Class ReceiptDesignerLineItem
        Public Property Description As String
        Public Property DocumentNumber As String
        Public Property Amount As Decimal
    End Class
End Namespace
