Namespace Criteria
    Public Class DocumentsRecordedCriteria
        ''' <summary>
        ''' Nullable date bounds; DepartmentIds is not initialized and starts as Nothing.
        ''' </summary>
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property DepartmentIds As List(Of Integer)
    End Class
End Namespace
