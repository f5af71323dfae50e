Namespace Entities
    ''' <summary>Pages of one document in a print queue (Pages a range such as "1-3"), and their fee.</summary>
    Public Class PrintQueueItemEntity
        Public Property PrintQueueItemId As Integer
        Public Property PrintQueueId As Integer
        Public Property DocumentId As Integer
        Public Property Pages As String
        Public Property PageCount As Integer
        Public Property Copies As Integer = 1
        Public Property Fee As Decimal
    End Class
End Namespace
