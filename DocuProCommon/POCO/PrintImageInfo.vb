Namespace POCO
    ''' <summary>
    ''' One page image to print: its page number, full file path and private flag.
    ''' </summary>
    Public Class PrintImageInfo
        Public Property PageNumber As Integer
        Public Property FullPath As String
        Public Property IsPrivate As Boolean
    End Class
End Namespace
