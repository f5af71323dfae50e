Namespace Reports.POCO
    Public Class IndexReportData
        ''' <summary>
        ''' Starts as an empty list, ready to be filled.
        ''' </summary>
        Public Property Items As New List(Of IndexReportItem)
    End Class
End Namespace
