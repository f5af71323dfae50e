Namespace Entities
    Public Class PrintQueueItemEntity
        Public Property PrintQueueItemId As Integer
        Public Property PrintQueueId As Integer
        Public Property DocumentId As Integer
        ''' <summary>
        ''' Typed as a string, not a number; Copies, by contrast, defaults to 1.
        ''' </summary>
        Public Property Pages As String
        Public Property Copies As Integer = 1
        Public Property Fee As Decimal
    End Class
End Namespace
