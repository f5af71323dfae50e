Namespace POCO
    ''' <summary>
    ''' A slimmer Department that holds only the id and name.
    ''' </summary>
    Public Class DepartmentListItem
        Public Property DepartmentId As Integer
        Public Property Name As String
    End Class
End Namespace
