Namespace POCO
    Public Class DepartmentListItem
        Public Property DepartmentId As Integer
        Public Property Name As String
        Public Property UsesIncrementalNumbering As Boolean
        Public Property NextAvailableDocumentNumber As Integer
        Public Property ResetIncrementalAnnually As Boolean
    End Class
End Namespace
