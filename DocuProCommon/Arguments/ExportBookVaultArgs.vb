Namespace Arguments
    Public Class ExportBookVaultArgs
        Public Property ExportPath As String
        ''' <summary>
        ''' Nullable, so it can be left unset; the two Include flags default to False.
        ''' </summary>
        Public Property BookVaultId As Integer?
        Public Property IncludeRemoved As Boolean
        Public Property IncludeRestricted As Boolean
    End Class
End Namespace
