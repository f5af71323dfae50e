Namespace Entities
    ''' <summary>A state with marriage forms of its own; its id is its MarriageStates value.</summary>
    Public Class MarriageStateEntity
        Public Property MarriageStateId As Integer
        Public Property Abbreviation As String
        Public Property Description As String
    End Class
End Namespace
