Namespace Entities
    ''' <summary>
    ''' A named listing of the historical index. Listings nest through ParentId (Nothing at the top)
    ''' and hold images; listings and images share one id sequence.
    ''' </summary>
    Public Class HistoricalIndexListingEntity
        Public Property HistoricalIndexId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property Removed As Boolean
        Public Property Restricted As Boolean
    End Class
End Namespace
