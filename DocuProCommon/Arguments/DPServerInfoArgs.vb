Namespace Arguments
    ''' <summary>
    ''' All three values are plain strings; none is checked or parsed here.
    ''' </summary>
    Public Class DPServerInfoArgs
        Public Property ServerName As String
        Public Property InstallPath As String
        Public Property DocuProVersion As String
    End Class
End Namespace
