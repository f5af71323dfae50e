Namespace Entities
    ''' <summary>
    ''' A details string tied to one receipt, with a user id and an event time.
    ''' </summary>
    Public Class EventLogReceiptDetailsEntity
        Public Property EventLogReceiptDetailId As Integer
        Public Property ReceiptId As Integer
        Public Property Details As String
        Public Property UserId As Integer
        Public Property EventDateTime As DateTime
    End Class
End Namespace
