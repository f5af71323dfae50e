Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

''' <summary>Departments, their document numbering, and the fee structure each gives an instrument.</summary>
Partial Public Class DepartmentProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Department "
    Public Function GetDepartment(departmentId As Integer) As Department
        Using context = CreateContext()
            Return context.Departments.Find(departmentId)
        End Using
    End Function

    ' An id of 0 adds the department and sets its new id.
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim name As String = If(department.Name, "").Trim().ToLower()
                If name = "" Then
                    items.Add(New ValidationItem("Name", "A department needs a name."))
                ElseIf context.Departments.Any(Function(d) d.DepartmentId <> department.DepartmentId AndAlso d.Name.ToLower() = name) Then
                    items.Add(New ValidationItem("Name", $"Another department is named {department.Name}."))
                End If
                If department.UsesIncrementalNumbering AndAlso department.NextAvailableDocumentNumber < 1 Then
                    items.Add(New ValidationItem("NextAvailableDocumentNumber", "The next document number must be at least 1."))
                End If
                If items.Count > 0 Then Return items
            End If
            context.Departments.Update(department)
            context.SaveChanges()
        End Using
        Return items
    End Function

    ' Its instruments' fee structures, its users' assignments and the public printing option that
    ' names it go with it.
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            Dim department = context.Departments.Find(departmentId)
            Dim documents As Integer = context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM documents WHERE department_id = {departmentId}").Single()
            If department Is Nothing Then
                items.Add(New ValidationItem("DepartmentId", $"No department has the id {departmentId}."))
            ElseIf documents > 0 Then
                items.Add(New ValidationItem("DepartmentId", $"{department.Name} can't be deleted: {documents} document(s) use it."))
            Else
                Using transaction = context.Database.BeginTransaction()
                    context.DepartmentInstruments.Where(Function(di) di.DepartmentId = departmentId).ExecuteDelete()
                    context.UserDepartments.Where(Function(ud) ud.DepartmentId = departmentId).ExecuteDelete()
                    context.Options.Where(Function(o) o.OptionKey = "public_printing_department" AndAlso o.OptionValue = departmentId.ToString()).ExecuteDelete()
                    context.Departments.Remove(department)
                    context.SaveChanges()
                    transaction.Commit()
                End Using
            End If
        End Using
        Return items
    End Function

    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Using context = CreateContext()
            Return context.Departments.OrderBy(Function(d) d.Name).Select(Function(d) New DepartmentListItem With {
                .DepartmentId = d.DepartmentId, .Name = d.Name, .NextAvailableDocumentNumber = d.NextAvailableDocumentNumber}).ToList()
        End Using
    End Function

    Public Function GetDepartmentName(departmentId As Integer) As String
        Using context = CreateContext()
            Return If(context.Departments.Where(Function(d) d.DepartmentId = departmentId).Select(Function(d) d.Name).FirstOrDefault(), "")
        End Using
    End Function

    ' The user's departments when a user is given, those of the id filters when given, else all.
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.Departments.AsQueryable()
            If criteria.UserId.HasValue Then query = query.Where(Function(d) context.UserDepartments.Any(Function(ud) ud.UserId = criteria.UserId.Value AndAlso ud.DepartmentId = d.DepartmentId))
            If criteria.DepartmentIDFilters IsNot Nothing Then query = query.Where(Function(d) criteria.DepartmentIDFilters.Contains(d.DepartmentId))
            Dim items = query.OrderBy(Function(d) d.Name).Select(Function(d) New StandardComboBoxItem With {.Value = d.DepartmentId, .Display = d.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, criteria.AdditionalFirstItemText))
            Return items
        End Using
    End Function
#End Region
#Region " Document Numbers "
    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        Using context = CreateContext()
            context.Database.ExecuteSql($"UPDATE departments SET next_available_document_number = next_available_document_number + 1 WHERE department_id = {departmentId}")
        End Using
    End Sub

    ' Their names.
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Using context = CreateContext()
            Return context.Departments.Where(Function(d) d.ResetIncrementalAnnually).OrderBy(Function(d) d.Name).Select(Function(d) d.Name).ToList()
        End Using
    End Function

    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        Using context = CreateContext()
            context.Database.ExecuteSql($"UPDATE departments SET next_available_document_number = 1 WHERE reset_incremental_annually")
        End Using
    End Sub
#End Region
#Region " Instruments "
    ' Nothing when the department gives the instrument none.
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Using context = CreateContext()
            Return (From di In context.DepartmentInstruments Join f In context.FeeStructures On di.FeeStructureId Equals f.FeeStructureId
                    Where di.DepartmentId = departmentId AndAlso di.InstrumentId = instrumentId Select f).FirstOrDefault()
        End Using
    End Function

    ' Every department, with the fee structure it gives the instrument, if any.
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrumentGridItem)
        Using context = CreateContext()
            Return context.Departments.OrderBy(Function(d) d.Name).Select(Function(d) New DepartmentInstrumentGridItem With {
                .DepartmentId = d.DepartmentId, .DepartmentName = d.Name,
                .FeeStructureId = context.DepartmentInstruments.Where(Function(di) di.DepartmentId = d.DepartmentId AndAlso di.InstrumentId = instrumentID).Select(Function(di) di.FeeStructureId).FirstOrDefault()}).ToList()
        End Using
    End Function
#End Region
End Class
