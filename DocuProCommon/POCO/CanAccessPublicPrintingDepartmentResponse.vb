Namespace POCO
    Public Class CanAccessPublicPrintingDepartmentResponse
        Public Property CanAccess As Boolean
        ''' <summary>
        ''' Reason is free text, and nothing here ties it to CanAccess.
        ''' </summary>
        Public Property Reason As String
    End Class
End Namespace
