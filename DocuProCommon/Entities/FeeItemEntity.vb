Namespace Entities
    Public Class FeeItemEntity
        Public Property FeeItemId As Integer
        Public Property FeeStructureId As Integer
        Public Property Description As String
        ''' <summary>
        ''' Held as a string; this class neither parses nor evaluates it.
        ''' </summary>
        Public Property Formula As String
    End Class
End Namespace
