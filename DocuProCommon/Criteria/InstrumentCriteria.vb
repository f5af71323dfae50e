Namespace Criteria
    Public Class InstrumentCriteria
        ''' <summary>
        ''' Nullable, so the only filter here can be left unset.
        ''' </summary>
        Public Property UserId As Integer?
    End Class
End Namespace
