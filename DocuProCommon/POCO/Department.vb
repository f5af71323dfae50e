Namespace POCO
    ''' <summary>
    ''' A department of the office. With incremental numbering its documents take the next available
    ''' number, which starts again at 1 each year when ResetIncrementalAnnually is set.
    ''' </summary>
    Public Class Department
        Public Property DepartmentId As Integer
        Public Property Name As String
        Public Property UsesIncrementalNumbering As Boolean
        Public Property NextAvailableDocumentNumber As Integer = 1
        Public Property ResetIncrementalAnnually As Boolean
    End Class
End Namespace
