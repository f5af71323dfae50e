Namespace Entities
    ''' <summary>
    ''' What an event on a receipt was about, beside the event log entry.
    ''' </summary>
    Public Class EventLogReceiptDetailsEntity
        Public Property EventLogReceiptDetailId As Integer
        Public Property EventLogId As Integer?
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property Amount As Decimal
        Public Property Details As String
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property EventDateTime As DateTime
    End Class
End Namespace
