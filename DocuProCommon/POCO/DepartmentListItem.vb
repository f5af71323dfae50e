Namespace POCO
    Public Class DepartmentListItem
        Public Property DepartmentId As Integer
        Public Property Name As String
        Public Property NextAvailableDocumentNumber As Integer
    End Class
End Namespace
