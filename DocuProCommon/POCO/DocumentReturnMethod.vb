Namespace POCO
    Public Class DocumentReturnMethod
        Public Property ReturnMethodId As Integer
        Public Property Name As String
        Public Property SourceId As Integer?
    End Class
End Namespace
