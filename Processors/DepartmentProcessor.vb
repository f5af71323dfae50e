Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

''' <summary>Departments, their document numbers, and the fee structure each gives an instrument.</summary>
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
    ''' <summary>
    ''' Find looks the row up by primary key and returns Nothing when no department has that id.
    ''' </summary>
    Public Function GetDepartment(departmentId As Integer) As Department
        Using context = CreateContext()
            Return context.Departments.Find(departmentId)
        End Using
    End Function

    ''' <summary>
    ''' Returns the problems found, or an empty list once the department is saved. With doValidation
    ''' False it saves without any checks.
    ''' </summary>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim name As String = If(department.Name, "").Trim().ToLower()
                ' A blank or Nothing name fails. Otherwise the trimmed, lowercased name is
                ' compared with every other department's lowercased name, excluding this
                ' department's own id. So " Recorder " clashes with a stored RECORDER.
                If name = "" OrElse context.Departments.Any(Function(d) d.DepartmentId <> department.DepartmentId AndAlso d.Name.ToLower() = name) Then
                    items.Add(New ValidationItem("Name", "A department needs a name of its own."))
                End If
                ' Checked only when incremental numbering is on, where a next number of 0 is
                ' rejected. A department without incremental numbering may keep 0.
                If department.UsesIncrementalNumbering AndAlso department.NextAvailableDocumentNumber < 1 Then
                    items.Add(New ValidationItem("NextAvailableDocumentNumber", "The next document number must be at least 1."))
                End If
                ' Stops before saving if anything failed, so a department that fails validation is
                ' never written.
                If items.Count > 0 Then Return items
            End If
            ' Update marks every mapped column for writing from this object, so values the caller
            ' left unset overwrite what is stored. With a store-generated key still at 0, it
            ' inserts instead.
            context.Departments.Update(department)
            context.SaveChanges()
        End Using
        Return items
    End Function

    ' Its instruments' fee structures, its users and the public printing option naming it go too.
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        ' Nothing is deleted while any document still uses the department. The count goes into the
        ' message, so 3 documents give "3 document(s) use it".
        Using context = CreateContext()
            Dim used As Integer = context.Documents.Count(Function(d) d.DepartmentId = departmentId)
            If used > 0 Then Return New List(Of ValidationItem) From {New ValidationItem("DepartmentId", $"The department can't be deleted: {used} document(s) use it.")}
            ' ExecuteDelete runs each delete directly in SQL, outside the change tracker. The
            ' transaction makes the four deletes all or nothing: if one throws, disposing the
            ' transaction before Commit rolls the others back. The link rows go before the
            ' department row.
            Using transaction = context.Database.BeginTransaction()
                context.DepartmentInstruments.Where(Function(x) x.DepartmentId = departmentId).ExecuteDelete()
                context.UserDepartments.Where(Function(x) x.DepartmentId = departmentId).ExecuteDelete()
                ' The id is compared as text, so department 12 removes an option whose value is
                ' exactly 12 but not one with a leading space.
                context.Options.Where(Function(x) x.OptionKey = "public_printing_department" AndAlso x.OptionValue = departmentId.ToString()).ExecuteDelete()
                context.Departments.Where(Function(x) x.DepartmentId = departmentId).ExecuteDelete()
                transaction.Commit()
            End Using
        End Using
        ' Also empty when the department didn't exist, since each delete then matches no rows.
        Return New List(Of ValidationItem)
    End Function

    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Using context = CreateContext()
            ' Sorted by name and projected in SQL, so only the id and name are read.
            Return context.Departments.OrderBy(Function(d) d.Name).Select(Function(d) New DepartmentListItem With {.DepartmentId = d.DepartmentId, .Name = d.Name}).ToList()
        End Using
    End Function

    Public Function GetDepartmentName(departmentId As Integer) As String
        ' Returns an empty string for an unknown id or a department with no name. Each call opens
        ' its own context through GetDepartment.
        Return If(GetDepartment(departmentId)?.Name, "")
    End Function

    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.Departments.AsQueryable()
            ' When a user is given, only departments linked to that user through UserDepartments
            ' remain.
            If criteria.UserId.HasValue Then query = From d In query Join ud In context.UserDepartments On d.DepartmentId Equals ud.DepartmentId
                                                     Where ud.UserId = criteria.UserId.Value Select d
            ' Nothing means no id filter. An empty list leaves no departments, because Contains on
            ' it matches nothing.
            If criteria.DepartmentIDFilters IsNot Nothing Then query = query.Where(Function(d) criteria.DepartmentIDFilters.Contains(d.DepartmentId))
            Dim items = query.OrderBy(Function(d) d.Name).Select(Function(d) New StandardComboBoxItem With {.Value = d.DepartmentId, .Display = d.Name}).ToList()
            ' The extra item, with value 0, is inserted after sorting so it stays first.
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, criteria.AdditionalFirstItemText))
            Return items
        End Using
    End Function
#End Region
#Region " Document Numbers "
    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        ' The addition happens inside one UPDATE, so two overlapping calls each add one rather
        ' than both writing the same value. An unknown id changes no row. _Execute takes a
        ' FormattableString, so departmentId is sent as a parameter instead of being pasted into
        ' the text.
        _Execute($"UPDATE departments SET next_available_document_number = next_available_document_number + 1 WHERE department_id = {departmentId}")
    End Sub

    ' Their names.
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Using context = CreateContext()
            ' Sorted by name, with the flag tested in SQL.
            Return context.Departments.Where(Function(d) d.ResetIncrementalAnnually).OrderBy(Function(d) d.Name).Select(Function(d) d.Name).ToList()
        End Using
    End Function

    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        ' Sets 1 for every flagged department, whatever its current number. Deciding when a new
        ' year has begun is up to the caller.
        _Execute($"UPDATE departments SET next_available_document_number = 1 WHERE reset_incremental_annually")
    End Sub
#End Region
#Region " Instruments "
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Using context = CreateContext()
            ' Returns Nothing when the department and instrument have no link, or when the link's
            ' FeeStructureId matches no fee structure.
            Return (From di In context.DepartmentInstruments Join f In context.FeeStructures On di.FeeStructureId Equals f.FeeStructureId
                    Where di.DepartmentId = departmentId AndAlso di.InstrumentId = instrumentId Select f).FirstOrDefault()
        End Using
    End Function

    ' Every department, with the fee structure it gives the instrument, if any.
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrumentGridItem)
        Using context = CreateContext()
            ' Each department gets a subquery for its link to the instrument. A department without
            ' a link still appears, with FeeStructureId at its type's default value.
            Return context.Departments.OrderBy(Function(d) d.Name).Select(Function(d) New DepartmentInstrumentGridItem With {
                .DepartmentId = d.DepartmentId, .DepartmentName = d.Name,
                .FeeStructureId = context.DepartmentInstruments.Where(Function(x) x.DepartmentId = d.DepartmentId AndAlso x.InstrumentId = instrumentID).
                    Select(Function(x) x.FeeStructureId).FirstOrDefault()}).ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Sub _Execute(sql As FormattableString)
        ' Each statement gets its own context, so separate calls share no transaction.
        Using context = CreateContext()
            context.Database.ExecuteSql(sql)
        End Using
    End Sub
#End Region
End Class
