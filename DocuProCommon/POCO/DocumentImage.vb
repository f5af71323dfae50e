Namespace POCO
    ''' <summary>
    ''' An image page joined with its document's id and number; FullPath is a string path, and
    ''' IsPrivate defaults to False.
    ''' </summary>
    Public Class DocumentImage
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property ImageId As Integer
        Public Property PageNumber As Integer
        Public Property FullPath As String
        Public Property IsPrivate As Boolean
    End Class
End Namespace
