Namespace POCO
    ' The least confidence (percent) at which a field read by auto-index needs no review.
    Public Class AutoIndexConfidence
        Public Property AutoIndexConfidenceId As Integer
        Public Property FieldName As String
        Public Property Confidence As Integer
    End Class
End Namespace
