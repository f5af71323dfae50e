Namespace Entities
    ''' <summary>
    ''' Holds only an id and its description text.
    ''' </summary>
    Public Class MarriageEndReasonEntity
        Public Property MarriageEndReasonId As Integer
        Public Property Description As String
    End Class
End Namespace
