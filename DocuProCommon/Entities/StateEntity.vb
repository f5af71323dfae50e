Namespace Entities
    ''' <summary>
    ''' A state record: numeric key, short abbreviation and full name.
    ''' </summary>
    Public Class StateEntity
        Public Property StateId As Integer
        Public Property Abbreviation As String
        Public Property Name As String
    End Class
End Namespace
