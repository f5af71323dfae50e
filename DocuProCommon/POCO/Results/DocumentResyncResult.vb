Namespace POCO.Results
    Public Class DocumentResyncResult
        Public Property Count As Integer
        Public Property Documents As List(Of Entities.DocumentEntity) = New List(Of Entities.DocumentEntity)
    End Class
End Namespace
