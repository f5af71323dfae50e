Namespace Criteria
    ''' <summary>
    ''' The documents of an iDoc export: recorded in the date range (each end optional) with a number
    ''' that matches the filter (* and ? wildcards; blank is all). ExportPath is the folder written to.
    ''' </summary>
    Public Class iDocExportCriteria
        Public Property CountyKey As String
        Public Property CustomerId As Integer?
        Public Property FromDate As DateTime?
        Public Property ToDate As DateTime?
        Public Property DocumentNumberFilter As String
        Public Property ExportPath As String
        Public Property EnableLogging As Boolean
    End Class
End Namespace
