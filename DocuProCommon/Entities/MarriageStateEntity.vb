Namespace Entities
    ' Its id is its MarriageStates value.
    Public Class MarriageStateEntity
        Public Property MarriageStateId As Integer
        Public Property Abbreviation As String
        Public Property Description As String
    End Class
End Namespace
