Namespace POCO
    ''' <summary>A reason the office gives when it rejects an eRecording package.</summary>
    Public Class ERejectionReason
        Public Property ERejectionReasonId As Integer
        Public Property Reason As String
        Public Property Active As Boolean = True
    End Class
End Namespace
