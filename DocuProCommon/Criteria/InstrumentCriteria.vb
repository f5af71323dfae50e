Namespace Criteria
    Public Class InstrumentCriteria
        ''' <summary>The user whose screen layout is read.</summary>
        Public Property UserId As Integer?
    End Class
End Namespace
