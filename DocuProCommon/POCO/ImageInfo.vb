Namespace POCO
    ''' <summary>
    ''' The same image fields as DocumentImage, without DocumentId and DocumentNumber.
    ''' </summary>
    Public Class ImageInfo
        Public Property ImageId As Integer
        Public Property PageNumber As Integer
        Public Property FullPath As String
        Public Property IsPrivate As Boolean
    End Class
End Namespace
