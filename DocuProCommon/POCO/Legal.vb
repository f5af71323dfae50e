Namespace POCO
    Public Class Legal
        Public Property LegalId As Integer
        Public Property DocumentId As Integer
        ''' <summary>
        ''' SortOrder is a plain Integer and is 0 when not assigned.
        ''' </summary>
        Public Property SortOrder As Integer
        ''' <summary>
        ''' CityId and SubdivisionId are nullable; Township, Range and Section are strings, as in
        ''' TownshipRangeSectionEntity.
        ''' </summary>
        Public Property CityId As Integer?
        Public Property SubdivisionId As Integer?
        Public Property Lot As String
        Public Property Block As String
        Public Property Township As String
        Public Property Range As String
        Public Property Section As String
        Public Property SurveyName As String
        Public Property Notes As String
    End Class
End Namespace
