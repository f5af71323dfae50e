Namespace POCO
    ''' <summary>
    ''' A title paired with one lien: the title number and VIN, and the lien holder's name.
    ''' </summary>
    Public Class TitleLien
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        Public Property VIN As String
        Public Property LienId As Integer
        Public Property LienHolder As String
    End Class
End Namespace
