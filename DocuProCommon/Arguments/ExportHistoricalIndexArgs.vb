Namespace Arguments
    ''' <summary>
    ''' What to export: the listing HistoricalIndexId with everything under it (Nothing for the whole
    ''' index), into the folder ExportPath. Removed and restricted items stay out unless included.
    ''' </summary>
    Public Class ExportHistoricalIndexArgs
        Public Property ExportPath As String
        Public Property HistoricalIndexId As Integer?
        Public Property IncludeRemoved As Boolean
        Public Property IncludeRestricted As Boolean
    End Class
End Namespace
