Namespace Entities
    ''' <summary>
    ''' Carries just an id and a name, with no other values.
    ''' </summary>
    Public Class ImageTypeEntity
        Public Property ImageTypeId As Integer
        Public Property Name As String
    End Class
End Namespace
