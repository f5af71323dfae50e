Namespace Data
    ''' <summary>
    ''' The context keys this on the task and user pair, so it has no id property.
    ''' </summary>
    Public Class WorkflowTaskUser
        Public Property WorkflowTaskId As Integer
        Public Property UserId As Integer
    End Class

    ''' <summary>
    ''' Keyed on the task and OptionKey, giving one value per key per task.
    ''' </summary>
    Public Class WorkflowTaskOption
        Public Property WorkflowTaskId As Integer
        Public Property OptionKey As String
        Public Property OptionValue As String
    End Class
End Namespace
