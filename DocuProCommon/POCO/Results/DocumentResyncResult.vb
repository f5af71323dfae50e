Namespace POCO.Results
    Public Class DocumentResyncResult
        Public Property Count As Integer
        ''' <summary>
        ''' Starts empty; Count is set on its own, so it need not equal Documents.Count.
        ''' </summary>
        Public Property Documents As New List(Of Entities.DocumentEntity)
    End Class
End Namespace
