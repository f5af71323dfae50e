Namespace Criteria
    ''' <summary>T names the shape of the rows that the search hands back.</summary>
    Public Class DocumentSearchCriteria(Of T)
        Public Property DocumentIds As List(Of Integer)
        Public Property DocumentNumber As String
        Public Property DepartmentIds As List(Of Integer)
        Public Property RecordDateStart As Date?
        Public Property RecordDateEnd As Date?
        Public Property UseLongTimeFormat As Boolean
    End Class
End Namespace
