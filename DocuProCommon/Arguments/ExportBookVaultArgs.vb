Namespace Arguments
    ''' <summary>
    ''' What to export: the vault BookVaultId with everything under it (Nothing for all vaults), into
    ''' the folder ExportPath. Removed and restricted items stay out unless included.
    ''' </summary>
    Public Class ExportBookVaultArgs
        Public Property ExportPath As String
        Public Property BookVaultId As Integer?
        Public Property IncludeRemoved As Boolean
        Public Property IncludeRestricted As Boolean
    End Class
End Namespace
