Namespace POCO
    Public Class DocumentDatesAndDepartment
        Public Property DocumentId As Integer
        ''' <summary>
        ''' RecordDate is nullable; DepartmentId is not and defaults to 0.
        ''' </summary>
        Public Property RecordDate As Date?
        Public Property DepartmentId As Integer
    End Class
End Namespace
