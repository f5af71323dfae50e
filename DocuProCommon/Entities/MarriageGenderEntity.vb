Namespace Entities
    ''' <summary>
    ''' Holds only an id and its description text.
    ''' </summary>
    Public Class MarriageGenderEntity
        Public Property MarriageGenderId As Integer
        Public Property Description As String
    End Class
End Namespace
