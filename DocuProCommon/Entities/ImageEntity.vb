Namespace Entities
    Public Class ImageEntity
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer
        ''' <summary>The image file, relative to the resource_path folder.</summary>
        Public Property FilePath As String
    End Class
End Namespace
