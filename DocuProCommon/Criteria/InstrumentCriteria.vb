Namespace Criteria
    Public Class InstrumentCriteria
        ''' <summary>The user whose screen layout is read.</summary>
        Public Property UserId As Integer?
        ''' <summary>Only the members of this group; none or 0 is every instrument.</summary>
        Public Property InstrumentGroupId As Integer?
        Public Property ActiveOnly As Boolean
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
