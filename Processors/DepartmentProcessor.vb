Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' Departments: keeping them, their document numbering, and the fee structure each gives an
''' instrument.
''' </summary>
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
#Region " Private Class Members "
    Private Const _publicPrintingDepartmentOptionKey As String = "public_printing_department"
#End Region
#Region " Department "
    Public Function GetDepartment(departmentId As Integer) As Department
        Using context = CreateContext()
            Return context.Departments.AsNoTracking().FirstOrDefault(Function(d) d.DepartmentId = departmentId)
        End Using
    End Function

    ''' <summary>Adds the department when its id is 0, else updates it; the new id is set on the item.</summary>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        If doValidation Then
            Dim items = _ValidateDepartment(department)
            If items.Count > 0 Then Return items
        End If
        Using context = CreateContext()
            If department.DepartmentId = 0 Then
                context.Departments.Add(department)
            Else
                context.Departments.Update(department)
            End If
            context.SaveChanges()
        End Using
        Return New List(Of ValidationItem)
    End Function

    ''' <summary>
    ''' Deletes the department with its instruments' fee structures, its users' assignments and the
    ''' public printing option that names it; refused while documents use it.
    ''' </summary>
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            Dim department = context.Departments.Find(departmentId)
            If department Is Nothing Then
                items.Add(New ValidationItem(NameOf(Department.DepartmentId), $"No department has the id {departmentId}."))
                Return items
            End If
            Dim documentCount As Integer = context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM documents WHERE department_id = {departmentId}").Single()
            If documentCount > 0 Then
                items.Add(New ValidationItem(NameOf(Department.DepartmentId), $"The department {department.Name} can't be deleted: {documentCount} document(s) use it."))
                Return items
            End If
            Dim departmentValue As String = departmentId.ToString()
            Using transaction = context.Database.BeginTransaction()
                context.DepartmentInstruments.Where(Function(di) di.DepartmentId = departmentId).ExecuteDelete()
                context.UserDepartments.Where(Function(ud) ud.DepartmentId = departmentId).ExecuteDelete()
                context.Options.Where(Function(o) o.OptionKey = _publicPrintingDepartmentOptionKey AndAlso o.OptionValue = departmentValue).ExecuteDelete()
                context.Departments.Remove(department)
                context.SaveChanges()
                transaction.Commit()
            End Using
        End Using
        Return items
    End Function
#End Region
#Region " Lists "
    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Using context = CreateContext()
            Return context.Departments.OrderBy(Function(d) d.Name).
                Select(Function(d) New DepartmentListItem With {
                    .DepartmentId = d.DepartmentId,
                    .Name = d.Name,
                    .UsesIncrementalNumbering = d.UsesIncrementalNumbering,
                    .NextAvailableDocumentNumber = d.NextAvailableDocumentNumber,
                    .ResetIncrementalAnnually = d.ResetIncrementalAnnually}).
                ToList()
        End Using
    End Function

    Public Function GetDepartmentName(departmentId As Integer) As String
        Using context = CreateContext()
            Return If(context.Departments.Where(Function(d) d.DepartmentId = departmentId).Select(Function(d) d.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function

    ''' <summary>The user's departments when a user is given, only those of the id filters when given, else all.</summary>
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.Departments.AsQueryable()
            If criteria.UserId.HasValue Then
                Dim userId As Integer = criteria.UserId.Value
                query = query.Where(Function(d) context.UserDepartments.Any(Function(ud) ud.UserId = userId AndAlso ud.DepartmentId = d.DepartmentId))
            End If
            If criteria.DepartmentIDFilters IsNot Nothing Then
                Dim ids = criteria.DepartmentIDFilters
                query = query.Where(Function(d) ids.Contains(d.DepartmentId))
            End If
            Dim items = query.OrderBy(Function(d) d.Name).Select(Function(d) New StandardComboBoxItem With {.Value = d.DepartmentId, .Display = d.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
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

    ''' <summary>The names of the departments whose numbering starts again each year.</summary>
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Using context = CreateContext()
            Return context.Departments.Where(Function(d) d.ResetIncrementalAnnually).OrderBy(Function(d) d.Name).Select(Function(d) d.Name).ToList()
        End Using
    End Function

    ''' <summary>Those departments start again at document number 1.</summary>
    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        Using context = CreateContext()
            context.Database.ExecuteSql($"UPDATE departments SET next_available_document_number = 1 WHERE reset_incremental_annually")
        End Using
    End Sub
#End Region
#Region " Instruments "
    ''' <summary>The fee structure that the department gives the instrument, or Nothing when it gives none.</summary>
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Using context = CreateContext()
            Return (From link In context.DepartmentInstruments
                    Join feeStructure In context.FeeStructures On link.FeeStructureId Equals feeStructure.FeeStructureId
                    Where link.DepartmentId = departmentId AndAlso link.InstrumentId = instrumentId
                    Select feeStructure).AsNoTracking().FirstOrDefault()
        End Using
    End Function

    ''' <summary>Every department, with the fee structure it gives the instrument where it gives one.</summary>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrumentGridItem)
        Using context = CreateContext()
            Dim links = context.DepartmentInstruments.Where(Function(di) di.InstrumentId = instrumentID).ToList()
            Dim feeStructures = context.FeeStructures.ToDictionary(Function(f) f.FeeStructureId, Function(f) f.Name)
            Return context.Departments.OrderBy(Function(d) d.Name).AsEnumerable().
                Select(Function(d)
                           Dim feeStructureId = links.FirstOrDefault(Function(l) l.DepartmentId = d.DepartmentId)?.FeeStructureId
                           Return New DepartmentInstrumentGridItem With {
                               .DepartmentId = d.DepartmentId,
                               .DepartmentName = d.Name,
                               .FeeStructureId = feeStructureId,
                               .FeeStructureName = If(feeStructureId.HasValue AndAlso feeStructures.ContainsKey(feeStructureId.Value), feeStructures(feeStructureId.Value), String.Empty)}
                       End Function).
                ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>A name, unique among departments; with incremental numbering, a next number of at least 1.</summary>
    Private Function _ValidateDepartment(department As Department) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(department.Name) Then
            items.Add(New ValidationItem(NameOf(Department.Name), "A department needs a name."))
        Else
            Dim name As String = department.Name.Trim().ToLower()
            Dim id As Integer = department.DepartmentId
            Using context = CreateContext()
                If context.Departments.Any(Function(d) d.DepartmentId <> id AndAlso d.Name.ToLower() = name) Then
                    items.Add(New ValidationItem(NameOf(Department.Name), $"Another department is named {department.Name.Trim()}."))
                End If
            End Using
        End If
        If department.UsesIncrementalNumbering AndAlso department.NextAvailableDocumentNumber < 1 Then
            items.Add(New ValidationItem(NameOf(Department.NextAvailableDocumentNumber), "The next available document number must be at least 1."))
        End If
        Return items
    End Function
#End Region
End Class
