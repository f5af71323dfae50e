Namespace POCO
    Public Class DocumentClass
        ''' <summary>
        ''' Each entry links a class Name to one DocumentId.
        ''' </summary>
        Public Property DocumentClassId As Integer
        Public Property DocumentId As Integer
        Public Property Name As String
    End Class
End Namespace
