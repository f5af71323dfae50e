Imports DocuProCommon.POCO

''' <summary>Public printing, through the department set in the public_printing_department option.</summary>
Partial Public Class PublicPrintingProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Public Methods "
    ' The department must be set, exist, and be one of the user's.
    Public Function DoesUserHaveAccessToPublicPrintingDepartment(userID As Long) As CanAccessPublicPrintingDepartmentResponse
        Dim response As New CanAccessPublicPrintingDepartmentResponse
        Dim departmentId As Integer
        ' The TryParse result is not checked. A missing or non-numeric option leaves departmentId
        ' at 0, which is then looked up like any other id.
        Integer.TryParse(New UtilitiesProcessor(ConnectionString).GetGlobalOption("public_printing_department"), departmentId)
        Using context = CreateContext()
            ' Find looks among tracked entities first and then queries by key.
            Dim department = context.Departments.Find(departmentId)
            If department Is Nothing Then
                response.Reason = "The public printing department is not set."
            ElseIf Not context.UserDepartments.Any(Function(ud) ud.UserId = userID AndAlso ud.DepartmentId = departmentId) Then
                response.Reason = $"The user is not assigned to the public printing department, {department.Name}."
            Else
                ' On success Reason is left unset, so only CanAccess tells the caller anything.
                response.CanAccess = True
            End If
        End Using
        Return response
    End Function
#End Region
End Class
