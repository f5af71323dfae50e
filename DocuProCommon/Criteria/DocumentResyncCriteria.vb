Namespace Criteria
    Public Class DocumentResyncCriteria
        ''' <summary>
        ''' Both date bounds are nullable and DepartmentIds starts as Nothing, so every filter here
        ''' can be left unset.
        ''' </summary>
        Public Property RecordDateStart As Date?
        Public Property RecordDateEnd As Date?
        Public Property DepartmentIds As List(Of Integer)
        Public Property CountOnly As Boolean
        Public Property Reason As String
    End Class
End Namespace
