Namespace Criteria
    Public Class RecordingVolumeBySourceCriteria
        ''' <summary>
        ''' Nullable date bounds; DepartmentIds starts as Nothing until a list is assigned.
        ''' </summary>
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property DepartmentIds As List(Of Integer)
    End Class
End Namespace
