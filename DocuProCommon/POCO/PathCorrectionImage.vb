Namespace POCO
    ''' <summary>
    ''' A document's image, located by a relative path and a file name.
    ''' </summary>
    Public Class PathCorrectionImage
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property RelativePath As String
        Public Property FileName As String
    End Class
End Namespace
