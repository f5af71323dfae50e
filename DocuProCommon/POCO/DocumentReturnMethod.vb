Namespace POCO
    Public Class DocumentReturnMethod
        Public Property ReturnMethodId As Integer
        Public Property Name As String
        ''' <summary>
        ''' SourceId is nullable and may be Nothing; PrintReturn defaults to False.
        ''' </summary>
        Public Property SourceId As Integer?
        Public Property PrintReturn As Boolean
    End Class
End Namespace
