Namespace POCO
    ''' <summary>
    ''' A township, range and section row, each held as text, with its id.
    ''' </summary>
    Public Class TRSGridItem
        Public Property TownshipRangeSectionId As Integer
        Public Property Township As String
        Public Property Range As String
        Public Property Section As String
    End Class
End Namespace
