Namespace Entities
    Public Class ErrorLogEntity
        Public Property ErrorLogId As Integer
        Public Property ErrorDate As DateTime
        ''' <summary>
        ''' Nullable, so an entry can carry no user id; ErrorDate is a non-nullable DateTime.
        ''' </summary>
        Public Property UserId As Integer?
        Public Property Workstation As String
        Public Property Message As String
        Public Property StackTrace As String
        Public Property Emailed As Boolean
    End Class
End Namespace
