Namespace POCO
    ''' <summary>One page image of a document: its file, relative to the resource_path folder.</summary>
    Public Class ImageInfo
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer
        Public Property FilePath As String
    End Class
End Namespace
