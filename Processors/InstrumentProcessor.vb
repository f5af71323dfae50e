Imports System.IO
Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.POCO.Results
Imports Microsoft.EntityFrameworkCore
Imports Microsoft.VisualBasic.FileIO
Imports Processors.Data

''' <summary>
''' Instrument types: keeping them, their rules and lists, their import from a file, their fees per
''' department, the report forms they print, and what uses them.
''' </summary>
Partial Public Class InstrumentProcessor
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
    ' A code is one to ten letters, digits or hyphens, such as "DEED" or "UCC-1".
    Private Shared ReadOnly _codePattern As New Regex("^[A-Za-z0-9-]{1,10}$")
#End Region
#Region " Keep Instruments "
    ''' <summary>Adds the instrument (its new id is set on it) or updates it, after validation when asked.</summary>
    Public Function SaveInstrument(args As SaveInstrumentArgs, doValidation As Boolean) As List(Of ValidationItem)
        Dim instrument = args.Instrument
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateInstrument(context, instrument.InstrumentId, instrument.Name, instrument.Code, instrument.UseAutoBook, instrument.BookTypeId)
                If items.Count > 0 Then Return items
            End If
            Dim row As InstrumentEntity
            If instrument.InstrumentId = 0 Then
                row = New InstrumentEntity
                ' Values are copied before the add, so that the key the add generates is kept.
                context.Entry(row).CurrentValues.SetValues(instrument)
                context.Instruments.Add(row)
            Else
                row = context.Instruments.Include(Function(i) i.InstrumentGroups).Single(Function(i) i.InstrumentId = instrument.InstrumentId)
                context.Entry(row).CurrentValues.SetValues(instrument)
            End If
            If args.InstrumentGroupIds IsNot Nothing Then
                Dim groupIds = args.InstrumentGroupIds
                row.InstrumentGroups = context.InstrumentGroups.Where(Function(g) groupIds.Contains(g.InstrumentGroupId)).ToList()
            End If
            context.SaveChanges()
            instrument.InstrumentId = row.InstrumentId
        End Using
        Return New List(Of ValidationItem)
    End Function

    ''' <summary>
    ''' Saves the edited rows of the list screen (a row with id 0 is added). When any row fails
    ''' validation, none is saved.
    ''' </summary>
    Public Function SaveInstrumentListItems(itemsToSave As List(Of InstrumentListItem), doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items As New List(Of ValidationItem)
                For Each item In itemsToSave
                    items.AddRange(_ValidateInstrument(context, item.InstrumentId, item.Name, item.Code, item.UseAutoBook, item.BookTypeId))
                Next
                For Each duplicate In itemsToSave.Where(Function(i) Not String.IsNullOrWhiteSpace(i.Code)).
                        GroupBy(Function(i) i.Code.Trim().ToUpperInvariant()).Where(Function(g) g.Count() > 1)
                    items.Add(New ValidationItem("Code", $"The code {duplicate.Key} is given to more than one instrument."))
                Next
                If items.Count > 0 Then Return items
            End If
            For Each item In itemsToSave
                Dim row As InstrumentEntity
                If item.InstrumentId = 0 Then
                    row = New InstrumentEntity
                    context.Instruments.Add(row)
                Else
                    row = context.Instruments.Find(item.InstrumentId)
                End If
                row.Name = item.Name
                row.Code = item.Code
                row.Active = item.Active
                row.IsDocumentType = item.IsDocumentType
                row.BookTypeId = item.BookTypeId
                row.UseAutoBook = item.UseAutoBook
                row.WorkflowSchemaId = item.WorkflowSchemaId
                row.ERecordingWorkflowSchemaId = item.ERecordingWorkflowSchemaId
                row.CustomFieldGroupId = item.CustomFieldGroupId
            Next
            context.SaveChanges()
        End Using
        Return New List(Of ValidationItem)
    End Function

    Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
        Using context = CreateContext()
            Dim query = context.Instruments.AsNoTracking()
            If includeInstrumentGroups Then query = query.Include(Function(i) i.InstrumentGroups)
            Return query.FirstOrDefault(Function(i) i.InstrumentId = instrumentId)
        End Using
    End Function

    ''' <summary>The instrument of that name, whatever its case; Nothing when there is none.</summary>
    Public Function GetInstrumentByName(instrumentName As String) As InstrumentEntity
        Dim name As String = If(instrumentName, String.Empty).Trim().ToUpper()
        Using context = CreateContext()
            Return context.Instruments.AsNoTracking().OrderBy(Function(i) i.InstrumentId).FirstOrDefault(Function(i) i.Name.ToUpper() = name)
        End Using
    End Function

    ''' <summary>Refused while documents use the instrument; else it goes with its links.</summary>
    Public Function DeleteInstrument(instrumentID As Integer) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            Dim uses As Integer = context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM document_instruments WHERE instrument_id = {instrumentID}").Single()
            If uses > 0 Then
                items.Add(New ValidationItem("InstrumentId", $"The instrument is used by {uses} document(s) and can't be deleted."))
                Return items
            End If
            Dim row = context.Instruments.Include(Function(i) i.InstrumentGroups).FirstOrDefault(Function(i) i.InstrumentId = instrumentID)
            If row Is Nothing Then Return items
            context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentID).ExecuteDelete()
            context.DepartmentInstruments.Where(Function(d) d.InstrumentId = instrumentID).ExecuteDelete()
            context.Instruments.Remove(row)
            context.SaveChanges()
        End Using
        Return items
    End Function

    Public Function GetInstrumentCount() As Integer
        Using context = CreateContext()
            Return context.Instruments.Count()
        End Using
    End Function

    ''' <summary>Empties the instruments and the tables that only link to them, and restarts their ids.</summary>
    Public Sub TruncateInstrumentsTable()
        Using context = CreateContext()
            context.Database.ExecuteSqlRaw("TRUNCATE instruments, instrument_group_instruments, instrument_forms, department_instruments RESTART IDENTITY")
        End Using
    End Sub
#End Region
#Region " Rules "
    Public Function IsInstrumentCodeValid(instrumentCode As String) As Boolean
        Return instrumentCode IsNot Nothing AndAlso _codePattern.IsMatch(instrumentCode.Trim())
    End Function

    Public Function IsInstrumentDocumentType(instrumentId As Integer) As Boolean
        Using context = CreateContext()
            Return context.Instruments.Any(Function(i) i.InstrumentId = instrumentId AndAlso i.IsDocumentType)
        End Using
    End Function

    Public Function DoesInstrumentUseAutoBook(instrumentId As Integer) As Boolean
        Using context = CreateContext()
            Return context.Instruments.Any(Function(i) i.InstrumentId = instrumentId AndAlso i.UseAutoBook)
        End Using
    End Function

    ''' <summary>Each name that more than one instrument has (case aside), once.</summary>
    Public Function GetDuplicatedInstrumentNames() As List(Of String)
        Using context = CreateContext()
            Return context.Instruments.Where(Function(i) i.Name IsNot Nothing).GroupBy(Function(i) i.Name.ToUpper()).
                Where(Function(g) g.Count() > 1).Select(Function(g) g.Min(Function(i) i.Name)).OrderBy(Function(n) n).ToList()
        End Using
    End Function
#End Region
#Region " Lists "
    Public Function GetInstrumentListing(criteria As InstrumentCriteria) As List(Of InstrumentListItem)
        Using context = CreateContext()
            Return _FilterInstruments(context, criteria).OrderBy(Function(i) i.Name).Select(Function(i) New InstrumentListItem With {
                .InstrumentId = i.InstrumentId, .Name = i.Name, .Code = i.Code, .Active = i.Active, .IsDocumentType = i.IsDocumentType,
                .BookTypeId = i.BookTypeId, .UseAutoBook = i.UseAutoBook, .WorkflowSchemaId = i.WorkflowSchemaId,
                .ERecordingWorkflowSchemaId = i.ERecordingWorkflowSchemaId, .CustomFieldGroupId = i.CustomFieldGroupId}).ToList()
        End Using
    End Function

    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = _FilterInstruments(context, criteria).OrderBy(Function(i) i.Name).
                Select(Function(i) New StandardComboBoxItem With {.Value = i.InstrumentId, .Display = i.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function

    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.InstrumentGroups.OrderBy(Function(g) g.Name).
                Select(Function(g) New StandardComboBoxItem With {.Value = g.InstrumentGroupId, .Display = g.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function
#End Region
#Region " Import "
    ''' <summary>
    ''' Reads a comma-separated file of "code,name" lines (a first line "Code,Name" is a header, blank
    ''' lines are skipped) and adds each instrument whose line passes the same checks as a save.
    ''' </summary>
    Public Function ImportInstruments(fileFullPath As String) As InstrumentImportResult
        Dim result As New InstrumentImportResult
        Dim lines As String() = File.ReadAllLines(fileFullPath)
        Using context = CreateContext()
            For index As Integer = 0 To lines.Length - 1
                Dim fields As String() = _ReadFields(lines(index))
                If fields.All(Function(f) f.Length = 0) Then Continue For
                If index = 0 AndAlso String.Equals(fields(0), "Code", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim code As String = fields(0)
                Dim name As String = If(fields.Length > 1, fields(1), String.Empty)
                Dim items = _ValidateInstrument(context, 0, name, code, False, Nothing)
                If items.Count > 0 Then
                    result.RefusedInstruments.Add($"Line {index + 1}: {String.Join(" ", items.Select(Function(i) i.Message))}")
                    Continue For
                End If
                context.Instruments.Add(New InstrumentEntity With {.Code = code, .Name = name, .Active = True, .IsDocumentType = True})
                ' Saved line by line, so a later line with the same code is refused as taken.
                context.SaveChanges()
                result.AddedInstruments.Add(name)
            Next
        End Using
        Return result
    End Function
#End Region
#Region " Fees Per Department "
    ''' <summary>The fee items of the fee structure that the department gives the instrument.</summary>
    Public Function GetFeeItemsForDepartmentAndInstrument(instrumentId As Integer, departmentId As Integer) As List(Of FeeItemEntity)
        Using context = CreateContext()
            Return _FeeItemsForDepartment(context, instrumentId, departmentId).OrderBy(Function(f) f.FeeItemId).ToList()
        End Using
    End Function

    Public Function DoesInstrumentHaveFeeItemsForDepartment(instrumentId As Integer, departmentId As Integer) As Boolean
        Using context = CreateContext()
            Return _FeeItemsForDepartment(context, instrumentId, departmentId).Any()
        End Using
    End Function

    ''' <summary>The instruments to which the department gives this fee structure.</summary>
    Public Function GetFeeStructureDepartmentInstruments(feeStructureId As Integer, departmentId As Integer) As List(Of DepartmentInstrument)
        Using context = CreateContext()
            Dim rows = context.DepartmentInstruments.AsNoTracking().Where(Function(d) d.FeeStructureId = feeStructureId AndAlso d.DepartmentId = departmentId).ToList()
            Dim names = context.Instruments.Where(Function(i) rows.Select(Function(r) r.InstrumentId).Contains(i.InstrumentId)).ToDictionary(Function(i) i.InstrumentId, Function(i) i.Name)
            For Each row In rows
                row.InstrumentName = names.GetValueOrDefault(row.InstrumentId)
            Next
            Return rows.OrderBy(Function(r) r.InstrumentName).ToList()
        End Using
    End Function

    Public Sub UpdateDepartmentInstrumentFeeStructureId(departmentId As Integer, instrumentId As Integer, feeStructureId As Integer)
        Using context = CreateContext()
            Dim row = context.DepartmentInstruments.Find(departmentId, instrumentId)
            If row Is Nothing Then
                row = New DepartmentInstrument With {.DepartmentId = departmentId, .InstrumentId = instrumentId}
                context.DepartmentInstruments.Add(row)
            End If
            row.FeeStructureId = feeStructureId
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Report Forms "
    ''' <summary>Links the report definition to the instrument type for the report type; Nothing removes the link.</summary>
    Public Sub UpdateInstrumentTypeReportDefinition(instrumentTypeId As Integer, reportType As ReportTypes, reportDefinitionId As Integer?)
        Using context = CreateContext()
            Dim row = context.InstrumentForms.FirstOrDefault(Function(f) f.InstrumentId = instrumentTypeId AndAlso f.ReportType = reportType)
            If Not reportDefinitionId.HasValue Then
                If row IsNot Nothing Then context.InstrumentForms.Remove(row)
            Else
                If row Is Nothing Then
                    row = New InstrumentForm With {.InstrumentId = instrumentTypeId, .ReportType = reportType}
                    context.InstrumentForms.Add(row)
                End If
                row.ReportDefinitionId = reportDefinitionId.Value
            End If
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>The linked report definition's id, or 0.</summary>
    Public Function GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId As Integer, reportType As ReportTypes) As Integer
        Using context = CreateContext()
            Return context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentId AndAlso f.ReportType = reportType).
                Select(Function(f) f.ReportDefinitionId).FirstOrDefault()
        End Using
    End Function

    Public Function GetReportDefinitionsForInstrumentType(instrumentTypeId As Integer) As List(Of ReportDefinition)
        Using context = CreateContext()
            Dim ids = context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentTypeId).Select(Function(f) f.ReportDefinitionId)
            Return context.ReportDefinitions.AsNoTracking().Where(Function(r) ids.Contains(r.ReportDefinitionId)).OrderBy(Function(r) r.ReportType).ToList()
        End Using
    End Function

    Public Function GetInstrumentFormsForInstrumentType(instrumentTypeId As Integer) As List(Of InstrumentForm)
        Using context = CreateContext()
            Return context.InstrumentForms.AsNoTracking().Where(Function(f) f.InstrumentId = instrumentTypeId).OrderBy(Function(f) f.ReportType).ToList()
        End Using
    End Function

    Public Function GetInstrumentFormsForInstrumentAndReportType(instrumentTypes As List(Of Integer), reportType As ReportTypes) As List(Of InstrumentForm)
        Using context = CreateContext()
            Return context.InstrumentForms.AsNoTracking().Where(Function(f) instrumentTypes.Contains(f.InstrumentId) AndAlso f.ReportType = reportType).
                OrderBy(Function(f) f.InstrumentId).ToList()
        End Using
    End Function
#End Region
#Region " What Uses An Instrument "
    ''' <summary>Each instrument that has a book type, with that book type.</summary>
    Public Function GetBookTypeAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Using context = CreateContext()
            Dim names = context.QueryComboBoxItems($"SELECT book_type_id AS value, name AS display FROM book_types")
            Return _Associate(context.Instruments.Where(Function(i) i.BookTypeId IsNot Nothing).Select(Function(i) New AssociatedInstrument With {
                .InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .AssociatedId = i.BookTypeId.Value}).ToList(), names)
        End Using
    End Function

    ''' <summary>Each instrument that has a custom field group, with that group.</summary>
    Public Function GetCustomFieldGroupAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Using context = CreateContext()
            Dim names = context.QueryComboBoxItems($"SELECT custom_field_group_id AS value, name AS display FROM custom_field_groups")
            Return _Associate(context.Instruments.Where(Function(i) i.CustomFieldGroupId IsNot Nothing).Select(Function(i) New AssociatedInstrument With {
                .InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .AssociatedId = i.CustomFieldGroupId.Value}).ToList(), names)
        End Using
    End Function

    Public Function GetInstrumentIDsAssciatedToBookType(bookTypeID As Integer) As List(Of Integer)
        Using context = CreateContext()
            Return context.Instruments.Where(Function(i) i.BookTypeId = bookTypeID).OrderBy(Function(i) i.InstrumentId).Select(Function(i) i.InstrumentId).ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>The fields of one comma-separated line, quotes honoured and blanks trimmed.</summary>
    Private Shared Function _ReadFields(line As String) As String()
        Using parser As New TextFieldParser(New StringReader(line)) With {.TextFieldType = FieldType.Delimited, .TrimWhiteSpace = True}
            parser.SetDelimiters(",")
            Return If(parser.ReadFields(), Array.Empty(Of String)())
        End Using
    End Function

    Private Function _ValidateInstrument(context As DocuProContext, instrumentId As Integer, name As String, code As String, useAutoBook As Boolean, bookTypeId As Integer?) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(name) Then items.Add(New ValidationItem("Name", "The instrument needs a name."))
        If Not IsInstrumentCodeValid(code) Then
            items.Add(New ValidationItem("Code", $"""{code}"" is not a valid code: one to ten letters, digits or hyphens."))
        Else
            Dim upperCode As String = code.Trim().ToUpper()
            If context.Instruments.Any(Function(i) i.InstrumentId <> instrumentId AndAlso i.Code.ToUpper() = upperCode) Then
                items.Add(New ValidationItem("Code", $"The code {code.Trim()} is taken by another instrument."))
            End If
        End If
        If useAutoBook AndAlso Not bookTypeId.HasValue Then items.Add(New ValidationItem("BookTypeId", "An instrument that uses auto book needs a book type."))
        Return items
    End Function

    Private Shared Function _FilterInstruments(context As DocuProContext, criteria As InstrumentCriteria) As IQueryable(Of InstrumentEntity)
        Dim query = context.Instruments.AsNoTracking()
        If criteria.ActiveOnly Then query = query.Where(Function(i) i.Active)
        If criteria.InstrumentGroupId.GetValueOrDefault() <> 0 Then
            Dim groupId As Integer = criteria.InstrumentGroupId.Value
            query = query.Where(Function(i) i.InstrumentGroups.Any(Function(g) g.InstrumentGroupId = groupId))
        End If
        Return query
    End Function

    Private Shared Function _FeeItemsForDepartment(context As DocuProContext, instrumentId As Integer, departmentId As Integer) As IQueryable(Of FeeItemEntity)
        Dim structureIds = context.DepartmentInstruments.Where(Function(d) d.DepartmentId = departmentId AndAlso d.InstrumentId = instrumentId).Select(Function(d) d.FeeStructureId)
        Return context.FeeItems.AsNoTracking().Where(Function(f) structureIds.Contains(f.FeeStructureId))
    End Function

    Private Shared Function _Associate(items As List(Of AssociatedInstrument), names As List(Of StandardComboBoxItem)) As List(Of AssociatedInstrument)
        For Each item In items
            item.AssociatedName = names.FirstOrDefault(Function(n) n.Value = item.AssociatedId)?.Display
        Next
        Return items.OrderBy(Function(i) i.AssociatedName).ThenBy(Function(i) i.InstrumentName).ToList()
    End Function
#End Region
End Class
