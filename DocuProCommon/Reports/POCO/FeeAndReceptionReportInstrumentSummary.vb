Namespace Reports.POCO
    ''' <summary>
    ''' One instrument name with its document and page counts.
    ''' </summary>
    Public Class FeeAndReceptionReportInstrumentSummary
        Public Property InstrumentName As String
        Public Property DocumentCount As Integer
        Public Property PageCount As Integer
    End Class
End Namespace
