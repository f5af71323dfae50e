Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    Public Class TRSManagementInitializationInfo
        ''' <summary>
        ''' This defaults to False when not assigned.
        ''' </summary>
        Public Property UseSectionTownshipRangeOrder As Boolean
        Public Property GridItems As List(Of TRSGridItem)
        ''' <summary>
        ''' Township and range choices are separate combo lists beside the grid rows.
        ''' </summary>
        Public Property TownshipsList As List(Of StandardComboBoxItem)
        Public Property RangeList As List(Of StandardComboBoxItem)
    End Class
End Namespace
