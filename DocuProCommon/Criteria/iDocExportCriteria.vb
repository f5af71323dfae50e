Namespace Criteria
    ''' <summary>
    ''' Combines customer, date range and document number filters with an output path and a logging
    ''' flag; the nullable ones can be left unset.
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
