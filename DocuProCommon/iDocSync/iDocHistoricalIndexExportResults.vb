Namespace iDocSync
    ''' <summary>What a historical index export wrote; Files are relative to the export folder.</summary>
    Public Class iDocHistoricalIndexExportResults
        Public Property ExportDate As DateTime
        Public Property ListingCount As Integer
        Public Property ImageCount As Integer
        Public Property Files As New List(Of String)
    End Class
End Namespace
