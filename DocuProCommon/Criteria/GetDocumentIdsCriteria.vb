Namespace Criteria
    Public Class GetDocumentIdsCriteria
        ''' <summary>
        ''' All three filters are nullable and can each be left unset.
        ''' </summary>
        Public Property DepartmentId As Integer?
        Public Property RecordDateStart As Date?
        Public Property RecordDateEnd As Date?
    End Class
End Namespace
