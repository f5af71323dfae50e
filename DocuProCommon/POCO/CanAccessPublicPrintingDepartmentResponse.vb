Namespace POCO
    ''' <summary>Whether a user may use the public printing department, and when not, why.</summary>
    Public Class CanAccessPublicPrintingDepartmentResponse
        Public Property CanAccess As Boolean
        Public Property Reason As String = String.Empty
    End Class
End Namespace
