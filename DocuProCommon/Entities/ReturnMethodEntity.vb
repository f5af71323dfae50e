Namespace Entities
    Public Class ReturnMethodEntity
        Public Property ReturnMethodId As Integer
        ''' <summary>
        ''' Not nullable here, though ReturnMethodCriteria.SourceId is nullable.
        ''' </summary>
        Public Property SourceId As Integer
        Public Property Name As String
        Public Property PrintReturn As Boolean
    End Class
End Namespace
