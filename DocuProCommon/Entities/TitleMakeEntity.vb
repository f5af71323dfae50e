Namespace Entities
    Public Class TitleMakeEntity
        Public Property TitleMakeId As Integer
        Public Property Code As String
        Public Property Name As String
        ''' <summary>
        ''' Active starts as True, so a newly constructed make is active until it is cleared.
        ''' </summary>
        Public Property Active As Boolean = True
    End Class
End Namespace
