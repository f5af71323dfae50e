Namespace POCO
    Public Class Department
        Public Property DepartmentId As Integer
        Public Property Name As String
        Public Property UsesIncrementalNumbering As Boolean
        Public Property NextAvailableDocumentNumber As Integer = 1
        ' The numbering starts again at 1 each year.
        Public Property ResetIncrementalAnnually As Boolean
    End Class
End Namespace
