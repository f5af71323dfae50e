Namespace Criteria
    Public Class TRSCriteria
        Public Property TownshipFilter As String
        Public Property RangeFilter As String
        ''' <summary>Sort by section, then township and range, instead of township, range, section.</summary>
        Public Property UseSectionTownshipRangeOrder As Boolean
    End Class
End Namespace
