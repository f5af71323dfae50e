Namespace Arguments
    ''' <summary>
    ''' Like EventLogArgs but keyed by TitleId, with no item type or workstation.
    ''' </summary>
    Public Class TitleEventLogArgs
        Public Property TitleId As Integer
        Public Property Title As String
        Public Property Details As String
        Public Property UserId As Integer
    End Class
End Namespace
