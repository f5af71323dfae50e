Namespace POCO
    ''' <summary>
    ''' What a delete did: deleted the row, or made it inactive because it is in use (Message says why).
    ''' </summary>
    Public Class DeleteModelThatCanBeMadeInactiveResult
        Public Property WasDeleted As Boolean
        Public Property WasMadeInactive As Boolean
        Public Property Message As String
    End Class
End Namespace
