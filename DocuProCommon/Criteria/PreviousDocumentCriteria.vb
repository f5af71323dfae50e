Namespace Criteria
    Public Class PreviousDocumentCriteria
        ''' <summary>
        ''' A string document number with an optional, nullable DepartmentId.
        ''' </summary>
        Public Property CurrentDocumentNumber As String
        Public Property DepartmentId As Integer?
    End Class
End Namespace
