Imports DocuProCommon.POCO

''' <summary>
''' Public printing: the department (and instrument) that public printing uses, set in the
''' public_printing_department and public_printing_instrument options.
''' </summary>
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
    ''' <summary>A user may use the public printing department when it is set, exists and is one of the user's departments.</summary>
    Public Function DoesUserHaveAccessToPublicPrintingDepartment(userID As Long) As CanAccessPublicPrintingDepartmentResponse
        Dim departmentId As Integer
        If Not Integer.TryParse(New UtilitiesProcessor(ConnectionString).GetGlobalOption("public_printing_department"), departmentId) OrElse departmentId <= 0 Then
            Return _Refuse("The public printing department is not set.")
        End If
        Using context = CreateContext()
            Dim department = context.Departments.Find(departmentId)
            If department Is Nothing Then Return _Refuse("The public printing department no longer exists.")
            If Not context.UserDepartments.Any(Function(ud) ud.UserId = userID AndAlso ud.DepartmentId = departmentId) Then
                Return _Refuse($"The user is not assigned to the public printing department, {department.Name}.")
            End If
        End Using
        Return New CanAccessPublicPrintingDepartmentResponse With {.CanAccess = True}
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _Refuse(reason As String) As CanAccessPublicPrintingDepartmentResponse
        Return New CanAccessPublicPrintingDepartmentResponse With {.CanAccess = False, .Reason = reason}
    End Function
#End Region
End Class
