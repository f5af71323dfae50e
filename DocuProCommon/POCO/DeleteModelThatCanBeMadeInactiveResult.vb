Namespace POCO
    ''' <summary>What a delete did: removed the row, or made it inactive because it is in use, and why.</summary>
    Public Class DeleteModelThatCanBeMadeInactiveResult
        Public Property Deleted As Boolean
        Public Property MadeInactive As Boolean
        Public Property Message As String
    End Class
End Namespace
