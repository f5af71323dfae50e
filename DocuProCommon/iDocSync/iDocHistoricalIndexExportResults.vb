Namespace iDocSync
    ' Files are relative to the export folder.
    Public Class iDocHistoricalIndexExportResults
        Public Property ExportDate As DateTime
        Public Property ListingCount As Integer
        Public Property Files As New List(Of String)
    End Class
End Namespace
