Namespace POCO.Lookups
    ''' <summary>
    ''' A custom receipt layout of the report definitions.
    ''' </summary>
    Public Class ReceiptReportComboBoxItem
        Public Property Value As Integer
        Public Property Display As String
    End Class
End Namespace
