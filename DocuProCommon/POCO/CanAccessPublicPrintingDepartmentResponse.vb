Namespace POCO
    Public Class CanAccessPublicPrintingDepartmentResponse
        Public Property CanAccess As Boolean
        ' Why not, when not.
        Public Property Reason As String
    End Class
End Namespace
