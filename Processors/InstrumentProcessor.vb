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
Imports Processors.Data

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
#Region " Keep Instruments "
    ''' <summary>
    ''' Returns the validation messages; an empty list means the instrument was written. The steps
    ''' run in order: validate, copy the values onto a row, replace the group links, save once, then
    ''' copy the generated key back.
    ''' </summary>
    Public Function SaveInstrument(args As SaveInstrumentArgs, doValidation As Boolean) As List(Of ValidationItem)
        Dim instrument = args.Instrument
        Using context = CreateContext()
            ' When doValidation is False, an empty list stands in for the result, so the save
            ' always goes ahead.
            Dim items = If(doValidation, _Validate(context, instrument.InstrumentId, instrument.Name, instrument.Code), New List(Of ValidationItem))
            If items.Count > 0 Then Return items
            ' _SaveRow returns either the tracked stored row or a new row already added to the
            ' context, so the link handling below works the same for both.
            Dim row = _SaveRow(context, instrument.InstrumentId, instrument)
            ' The instrument's groups become its stored group links.
            Dim groupIds = instrument.InstrumentGroups.Select(Function(g) g.InstrumentGroupId).ToList()
            ' Only a stored row (non-zero id) has links in the database. They must be loaded
            ' before Clear so that clearing removes the stored join rows; on an unloaded
            ' collection, Clear would have nothing to remove and the old links would stay beside
            ' the new ones.
            If row.InstrumentId <> 0 Then context.Entry(row).Collection(Function(i) i.InstrumentGroups).Load()
            row.InstrumentGroups.Clear()
            ' Group ids with no matching InstrumentGroups row are dropped without a message. A
            ' group id listed twice is still linked once, because the query returns each group row
            ' once.
            row.InstrumentGroups.AddRange(context.InstrumentGroups.Where(Function(g) groupIds.Contains(g.InstrumentGroupId)))
            context.SaveChanges()
            ' Copies the generated key back onto the caller's object after SaveChanges.
            ' ImportInstruments and other callers read the new id from there.
            instrument.InstrumentId = row.InstrumentId
            Return items
        End Using
    End Function

    ' Id 0 adds; when any row fails, none is saved.
    Public Function SaveInstrumentListItems(itemsToSave As List(Of InstrumentListItem), doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim items As New List(Of ValidationItem)
            If doValidation Then
                ' Each item is checked against stored rows only, so two new items in the same
                ' batch never see each other's codes. The grouping below catches those clashes.
                items = itemsToSave.SelectMany(Function(i) _Validate(context, i.InstrumentId, i.Name, i.Code)).ToList()
                ' Codes are compared trimmed and upper-cased, so "ab-1" and " AB-1 " in one batch
                ' produce a single message with the key AB-1. A null code groups as empty, and
                ' _Validate already refuses it.
                items.AddRange(itemsToSave.GroupBy(Function(i) If(i.Code, "").Trim().ToUpper()).Where(Function(g) g.Count() > 1).
                    Select(Function(g) New ValidationItem("Code", $"The code {g.Key} is given to more than one instrument.")))
                If items.Count > 0 Then Return items
            End If
            ' Every row is staged in one context and written by the single SaveChanges below.
            ' Unlike SaveInstrument, group links are left untouched. Generated ids stay on the
            ' tracked rows and are not copied back to the list items.
            itemsToSave.ForEach(Sub(i) _SaveRow(context, i.InstrumentId, i))
            context.SaveChanges()
            Return items
        End Using
    End Function

    ''' <summary>
    ''' Returns an untracked entity, or Nothing when the id is unknown. Groups are loaded only on
    ''' request.
    ''' </summary>
    Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
        Using context = CreateContext()
            Dim query = context.Instruments.AsNoTracking()
            If includeInstrumentGroups Then query = query.Include(Function(i) i.InstrumentGroups)
            Return query.FirstOrDefault(Function(i) i.InstrumentId = instrumentId)
        End Using
    End Function

    ''' <summary>
    ''' Matching is case-insensitive against the trimmed input. Stored names are upper-cased but not
    ''' trimmed. When several instruments share a name, the lowest id wins.
    ''' </summary>
    Public Function GetInstrumentByName(instrumentName As String) As InstrumentEntity
        Dim name As String = If(instrumentName, "").Trim().ToUpper()
        Using context = CreateContext()
            Return context.Instruments.AsNoTracking().OrderBy(Function(i) i.InstrumentId).FirstOrDefault(Function(i) i.Name.ToUpper() = name)
        End Using
    End Function

    ''' <summary>
    ''' Deletion is refused while any document references the instrument, and the count goes into
    ''' the message. Otherwise the dependent forms and department links go first, then the
    ''' instrument itself.
    ''' </summary>
    Public Function DeleteInstrument(instrumentID As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim uses = context.DocumentInstruments.Count(Function(d) d.InstrumentId = instrumentID)
            If uses > 0 Then Return New List(Of ValidationItem) From {New ValidationItem("InstrumentId", $"The instrument is used by {uses} document(s) and can't be deleted.")}
            ' ExecuteDelete runs against the database at once, not as part of the SaveChanges
            ' further down.
            context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentID).ExecuteDelete()
            context.DepartmentInstruments.Where(Function(d) d.InstrumentId = instrumentID).ExecuteDelete()
            ' Including the groups loads the join entries, so removing the instrument also removes
            ' its group links. An unknown id removes nothing, and the empty list is still
            ' returned.
            context.Instruments.RemoveRange(context.Instruments.Include(Function(i) i.InstrumentGroups).Where(Function(i) i.InstrumentId = instrumentID))
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetInstrumentCount() As Integer
        Using context = CreateContext()
            Return context.Instruments.Count()
        End Using
    End Function

    ''' <summary>
    ''' The join and dependent tables are listed in the same TRUNCATE so that PostgreSQL accepts
    ''' truncating tables linked by foreign keys. RESTART IDENTITY resets their id sequences as
    ''' well.
    ''' </summary>
    Public Sub TruncateInstrumentsTable()
        Using context = CreateContext()
            context.Database.ExecuteSqlRaw("TRUNCATE instruments, instrument_group_instruments, instrument_forms, department_instruments RESTART IDENTITY")
        End Using
    End Sub
#End Region
#Region " Rules "
    Public Function IsInstrumentCodeValid(instrumentCode As String) As Boolean
        ' The trimmed code must be 1 to 10 ASCII letters, digits or hyphens. "AB-12" passes; "A
        ' B", "" and Nothing fail.
        Return Regex.IsMatch(If(instrumentCode, "").Trim(), "^[A-Za-z0-9-]{1,10}$")
    End Function

    Public Function IsInstrumentDocumentType(instrumentId As Integer) As Boolean
        Using context = CreateContext()
            ' Also False when no instrument has this id.
            Return context.Instruments.Any(Function(i) i.InstrumentId = instrumentId AndAlso i.IsDocumentType)
        End Using
    End Function

    Public Function DoesInstrumentUseAutoBook(instrumentId As Integer) As Boolean
        Using context = CreateContext()
            Return context.Instruments.Any(Function(i) i.InstrumentId = instrumentId AndAlso i.UseAutoBook)
        End Using
    End Function

    Public Function GetDuplicatedInstrumentNames() As List(Of String)
        Using context = CreateContext()
            ' Names are grouped case-insensitively, and each duplicated name is reported once, as
            ' the smallest spelling by the database's string order. For example, "Deed" and "DEED"
            ' yield one entry.
            Return context.Instruments.GroupBy(Function(i) i.Name.ToUpper()).Where(Function(g) g.Count() > 1).
                Select(Function(g) g.Min(Function(i) i.Name)).OrderBy(Function(n) n).ToList()
        End Using
    End Function
#End Region
#Region " Lists "
    Public Function GetInstrumentListing(criteria As InstrumentCriteria) As List(Of InstrumentListItem)
        Using context = CreateContext()
            ' The criteria argument is not read, so every instrument is returned. The projection
            ' runs in the query, so only these columns are fetched.
            Return context.Instruments.OrderBy(Function(i) i.Name).Select(Function(i) New InstrumentListItem With {
                .InstrumentId = i.InstrumentId, .Name = i.Name, .Code = i.Code, .Active = i.Active, .IsDocumentType = i.IsDocumentType,
                .BookTypeId = i.BookTypeId, .UseAutoBook = i.UseAutoBook, .WorkflowSchemaId = i.WorkflowSchemaId,
                .ERecordingWorkflowSchemaId = i.ERecordingWorkflowSchemaId, .CustomFieldGroupId = i.CustomFieldGroupId}).ToList()
        End Using
    End Function

    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Only active instruments are returned, by name; the criteria argument is not read.
            Return context.Instruments.Where(Function(i) i.Active).OrderBy(Function(i) i.Name).Select(Function(i) New StandardComboBoxItem With {.Value = i.InstrumentId, .Display = i.Name}).ToList()
        End Using
    End Function

    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.InstrumentGroups.OrderBy(Function(g) g.Name).Select(Function(g) New StandardComboBoxItem With {.Value = g.InstrumentGroupId, .Display = g.Name}).ToList()
            ' The optional extra entry goes in position 0 with value 0, and its text is empty when
            ' none is given.
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, "")))
            Return items
        End Using
    End Function
#End Region
#Region " Import "
    ' "code,name" lines; a first line "Code,..." is a header.
    Public Function ImportInstruments(fileFullPath As String) As InstrumentImportResult
        ' Each line is saved on its own through SaveInstrument with validation. Lines already
        ' accepted stay committed when later ones are refused, and a code repeated further down
        ' the file is refused as already taken.
        Dim result As New InstrumentImportResult
        Dim lines As String() = IO.File.ReadAllLines(fileFullPath)
        For index As Integer = 0 To lines.Length - 1
            ' The split is at the first comma only, so names may contain commas: "D-1,Deed,
            ' Warranty" gives code D-1 and name "Deed, Warranty".
            Dim fields As String() = lines(index).Split(","c, 2, StringSplitOptions.TrimEntries)
            ' Blank lines are skipped anywhere in the file, but the header test applies only to
            ' the first line; a later "Code,…" line is imported as data.
            If lines(index).Trim() = "" OrElse (index = 0 AndAlso fields(0).Equals("Code", StringComparison.OrdinalIgnoreCase)) Then Continue For
            ' A line without a comma gets an empty name, which validation refuses. Every imported
            ' instrument is active and a document type.
            Dim instrument As New InstrumentEntity With {.Code = fields(0), .Name = If(fields.Length > 1, fields(1), ""), .Active = True, .IsDocumentType = True}
            Dim items = SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument}, True)
            If items.Count > 0 Then
                ' Line numbers count from 1, and all of a line's messages are joined with spaces.
                result.RefusedInstruments.Add($"Line {index + 1}: {String.Join(" ", items.Select(Function(i) i.Message))}")
            Else
                result.AddedInstruments.Add(instrument.Name)
            End If
        Next
        Return result
    End Function
#End Region
#Region " Fees Per Department "
    Public Function GetFeeItemsForDepartmentAndInstrument(instrumentId As Integer, departmentId As Integer) As List(Of FeeItemEntity)
        Using context = CreateContext()
            ' Returns the fee items of the fee structure linked to this department and instrument,
            ' sorted by id. The result is empty when no link exists.
            Return _FeeItems(context, instrumentId, departmentId).OrderBy(Function(f) f.FeeItemId).ToList()
        End Using
    End Function

    Public Function DoesInstrumentHaveFeeItemsForDepartment(instrumentId As Integer, departmentId As Integer) As Boolean
        Using context = CreateContext()
            ' Any() composes over the raw SQL, so only existence is queried.
            Return _FeeItems(context, instrumentId, departmentId).Any()
        End Using
    End Function

    Public Function GetFeeStructureDepartmentInstruments(feeStructureId As Integer, departmentId As Integer) As List(Of DepartmentInstrument)
        Using context = CreateContext()
            Return context.DepartmentInstruments.AsNoTracking().Where(Function(d) d.FeeStructureId = feeStructureId AndAlso d.DepartmentId = departmentId).
                OrderBy(Function(d) d.InstrumentId).ToList()
        End Using
    End Function

    Public Sub UpdateDepartmentInstrumentFeeStructureId(departmentId As Integer, instrumentId As Integer, feeStructureId As Integer)
        Using context = CreateContext()
            ' If(a, b) evaluates b only when a is Nothing, so a new link is added only when none
            ' exists for the pair; otherwise the stored one is updated.
            Dim row = If(context.DepartmentInstruments.FirstOrDefault(Function(d) d.DepartmentId = departmentId AndAlso d.InstrumentId = instrumentId),
                context.DepartmentInstruments.Add(New DepartmentInstrument With {.DepartmentId = departmentId, .InstrumentId = instrumentId}).Entity)
            row.FeeStructureId = feeStructureId
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Report Forms "
    Public Sub UpdateInstrumentTypeReportDefinition(instrumentTypeId As Integer, reportType As ReportTypes, reportDefinitionId As Integer?)
        Using context = CreateContext()
            ' Any existing form for this instrument and report type is deleted immediately. A new
            ' one is added only when an id is given, so passing Nothing just clears the setting.
            context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentTypeId AndAlso f.ReportType = reportType).ExecuteDelete()
            If reportDefinitionId.HasValue Then
                context.InstrumentForms.Add(New InstrumentForm With {.InstrumentId = instrumentTypeId, .ReportType = reportType, .ReportDefinitionId = reportDefinitionId.Value})
                context.SaveChanges()
            End If
        End Using
    End Sub

    Public Function GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId As Integer, reportType As ReportTypes) As Integer
        Using context = CreateContext()
            ' Returns 0 when no form is set, because FirstOrDefault over Integer yields 0.
            Return context.InstrumentForms.Where(Function(f) f.InstrumentId = instrumentId AndAlso f.ReportType = reportType).Select(Function(f) f.ReportDefinitionId).FirstOrDefault()
        End Using
    End Function

    ' Read by their columns: the reports area maps the table.
    Public Function GetReportDefinitionsForInstrumentType(instrumentTypeId As Integer) As List(Of DocuProCommon.POCO.ReportDefinition)
        Using context = CreateContext()
            ' SqlQuery turns the interpolated id into a SQL parameter. A null report_type is read
            ' as 0, and USING joins on the shared report_definition_id column.
            Return context.Database.SqlQuery(Of DocuProCommon.POCO.ReportDefinition)($"SELECT r.report_definition_id, r.name, coalesce(r.report_type, 0) AS report_type
                FROM report_definitions r JOIN instrument_forms f USING (report_definition_id) WHERE f.instrument_id = {instrumentTypeId} ORDER BY r.name").ToList()
        End Using
    End Function

    Public Function GetInstrumentFormsForInstrumentType(instrumentTypeId As Integer) As List(Of InstrumentForm)
        ' Nothing becomes the enum's zero value. The filter below treats ReportTypes.None as
        ' meaning every report type.
        Return GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {instrumentTypeId}, Nothing)
    End Function

    Public Function GetInstrumentFormsForInstrumentAndReportType(instrumentTypes As List(Of Integer), reportType As ReportTypes) As List(Of InstrumentForm)
        Using context = CreateContext()
            ' ReportTypes.None turns off the report-type filter. Results are ordered by
            ' instrument, then report type.
            Return context.InstrumentForms.AsNoTracking().Where(Function(f) instrumentTypes.Contains(f.InstrumentId) AndAlso (reportType = ReportTypes.None OrElse f.ReportType = reportType)).
                OrderBy(Function(f) f.InstrumentId).ThenBy(Function(f) f.ReportType).ToList()
        End Using
    End Function
#End Region
#Region " What Uses An Instrument "
    Public Function GetBookTypeAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Using context = CreateContext()
            ' Lists only instruments that have a book type, with that type's id as AssociatedId.
            Return context.Instruments.Where(Function(i) i.BookTypeId IsNot Nothing).OrderBy(Function(i) i.Name).
                Select(Function(i) New AssociatedInstrument With {.InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .AssociatedId = i.BookTypeId.Value}).ToList()
        End Using
    End Function

    Public Function GetCustomFieldGroupAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Using context = CreateContext()
            Return context.Instruments.Where(Function(i) i.CustomFieldGroupId IsNot Nothing).OrderBy(Function(i) i.Name).
                Select(Function(i) New AssociatedInstrument With {.InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .AssociatedId = i.CustomFieldGroupId.Value}).ToList()
        End Using
    End Function

    Public Function GetInstrumentIDsAssociatedToBookType(bookTypeID As Integer) As List(Of Integer)
        Using context = CreateContext()
            ' Returns the ids of instruments on this book type, ascending; empty when none match.
            Return context.Instruments.Where(Function(i) i.BookTypeId = bookTypeID).OrderBy(Function(i) i.InstrumentId).Select(Function(i) i.InstrumentId).ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>
    ''' A name is required. The code must pass the format rule before uniqueness is checked, so an
    ''' invalid code gets only the format message. The uniqueness check skips the instrument's own
    ''' id, so re-saving an unchanged code passes.
    ''' </summary>
    Private Function _Validate(context As DocuProContext, instrumentId As Integer, name As String, code As String) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(name) Then items.Add(New ValidationItem("Name", "The instrument needs a name."))
        Dim upperCode As String = If(code, "").Trim().ToUpper()
        If Not IsInstrumentCodeValid(code) Then
            items.Add(New ValidationItem("Code", $"""{code}"" is not a code: one to ten letters, digits or hyphens."))
        ElseIf context.Instruments.Any(Function(i) i.InstrumentId <> instrumentId AndAlso i.Code.ToUpper() = upperCode) Then
            items.Add(New ValidationItem("Code", $"The code {upperCode} is taken by another instrument."))
        End If
        Return items
    End Function

    ' Values go onto a new row before the add, so that the key the add generates is kept.
    Private Shared Function _SaveRow(context As DocuProContext, instrumentId As Integer, values As Object) As InstrumentEntity
        ' Values are matched by property name from either an entity or a list item, so one method
        ' serves both save paths.
        Dim row = If(context.Instruments.FirstOrDefault(Function(i) i.InstrumentId = instrumentId), New InstrumentEntity)
        context.Entry(row).CurrentValues.SetValues(values)
        ' A found row is already tracked; only the new row is still Detached and needs adding.
        If context.Entry(row).State = EntityState.Detached Then context.Instruments.Add(row)
        Return row
    End Function

    ' Read by their columns: the receipts area maps the table.
    Private Shared Function _FeeItems(context As DocuProContext, instrumentId As Integer, departmentId As Integer) As IQueryable(Of FeeItemEntity)
        ' Returns an unexecuted query, so callers' OrderBy and Any compose over this SQL. The
        ' interpolated ids become parameters.
        Return context.Database.SqlQuery(Of FeeItemEntity)($"SELECT fee_item_id, fee_structure_id, description, formula FROM fee_items WHERE fee_structure_id IN
            (SELECT fee_structure_id FROM department_instruments WHERE department_id = {departmentId} AND instrument_id = {instrumentId})")
    End Function
#End Region
End Class
