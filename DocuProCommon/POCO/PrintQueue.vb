Namespace POCO
    ''' <summary>
    ''' A print queue tied to a user and a workstation, with a public flag, a customer name, a
    ''' creation time and an open flag.
    ''' </summary>
    Public Class PrintQueue
        Public Property PrintQueueId As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property IsPublic As Boolean
        Public Property CustomerName As String
        Public Property CreatedDate As DateTime
        Public Property IsOpen As Boolean
    End Class
End Namespace
