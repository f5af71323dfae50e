Namespace Criteria
    ''' <summary>Titles issued in the date range (each end optional), written with the delimiter ("|" when unset).</summary>
    Public Class TitlesExportCriteria
        Public Property FromDate As DateTime?
        Public Property ToDate As DateTime?
        Public Property Delimiter As String
    End Class
End Namespace
