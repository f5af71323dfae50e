Namespace Enums
    ''' <summary>
    ''' What a workflow schema handles. Stored as its number.
    ''' </summary>
    Public Enum WorkflowTaskTypes
        None = 0
        DocumentRecording = 1
        eRecording = 2
    End Enum
End Namespace
