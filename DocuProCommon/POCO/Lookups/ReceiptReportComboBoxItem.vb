Namespace POCO.Lookups
    ''' <summary>
    ''' The same Value and Display pair as StandardComboBoxItem, without its constructors or
    ''' DisplayText.
    ''' </summary>
    Public Class ReceiptReportComboBoxItem
        Public Property Value As Integer
        Public Property Display As String
    End Class
End Namespace
