Namespace POCO
    Public Class Department
        Public Property DepartmentId As Integer
        Public Property Name As String
        Public Property UsesIncrementalNumbering As Boolean
        ''' <summary>
        ''' This starts at 1 rather than 0; UsesIncrementalNumbering and ResetIncrementalAnnually
        ''' default to False.
        ''' </summary>
        Public Property NextAvailableDocumentNumber As Integer = 1
        Public Property ResetIncrementalAnnually As Boolean
    End Class
End Namespace
