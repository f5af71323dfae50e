Namespace Entities
    ''' <summary>
    ''' Holds only an id and a name.
    ''' </summary>
    Public Class SourceEntity
        Public Property SourceId As Integer
        Public Property Name As String
    End Class
End Namespace
