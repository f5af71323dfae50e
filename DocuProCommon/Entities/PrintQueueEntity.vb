Namespace Entities
    Public Class PrintQueueEntity
        Public Property PrintQueueId As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property IsPublic As Boolean
        Public Property CustomerName As String
        Public Property CreatedDate As DateTime
        ''' <summary>
        ''' Defaults to True, so a new queue starts open.
        ''' </summary>
        Public Property IsOpen As Boolean = True
        ''' <summary>
        ''' Created empty, so items can be added to a new queue without first making the list.
        ''' </summary>
        Public Property Items As New List(Of PrintQueueItemEntity)
    End Class
End Namespace
