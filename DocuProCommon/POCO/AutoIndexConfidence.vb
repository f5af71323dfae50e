Namespace POCO
    ''' <summary>
    ''' The least confidence, in percent, at which an automatically read field is taken without review.
    ''' </summary>
    Public Class AutoIndexConfidence
        Public Property AutoIndexConfidenceId As Integer
        Public Property FieldName As String
        Public Property Confidence As Integer
    End Class
End Namespace
