Namespace Entities
    Public Class HistoricalIndexListingEntity
        Public Property HistoricalIndexId As Integer
        ''' <summary>
        ''' Nullable, so a row can have no parent; HistoricalIndexImageEntity uses a non-nullable
        ''' ParentId instead.
        ''' </summary>
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property Removed As Boolean
        Public Property Restricted As Boolean
    End Class
End Namespace
