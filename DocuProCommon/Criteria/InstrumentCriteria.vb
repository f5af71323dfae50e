Namespace Criteria
    Public Class InstrumentCriteria
        ''' <summary>The user whose screen layout is read.</summary>
        Public Property UserId As Integer?
        ''' <summary>Only this group's members; none or 0 is all.</summary>
        Public Property InstrumentGroupId As Integer?
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String = String.Empty
    End Class
End Namespace
