Namespace Arguments
    ''' <summary>The listing HistoricalIndexId and all under it (Nothing: all), into ExportPath.</summary>
    Public Class ExportHistoricalIndexArgs
        Public Property ExportPath As String
        Public Property HistoricalIndexId As Integer?
        Public Property IncludeRemoved As Boolean
        Public Property IncludeRestricted As Boolean
    End Class
End Namespace
