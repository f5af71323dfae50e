Namespace POCO
    ''' <summary>
    ''' One schema script that has not been applied yet.
    ''' </summary>
    Public Class DBUpdate
        Public Property Name As String
        Public Property Script As String
    End Class
End Namespace
