Namespace Criteria
    Public Class TRSCriteria
        ''' <summary>
        ''' Township and range filters are strings; the order flag defaults to False.
        ''' </summary>
        Public Property TownshipFilter As String
        Public Property RangeFilter As String
        Public Property UseSectionTownshipRangeOrder As Boolean
    End Class
End Namespace
