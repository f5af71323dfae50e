Namespace POCO
    ''' <summary>A title and one of its liens that is not released yet.</summary>
    Public Class TitleLien
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        Public Property VIN As String
        Public Property LienId As Integer
        Public Property LienHolder As String
        Public Property LienAmount As Decimal
    End Class
End Namespace
