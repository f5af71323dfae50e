Imports System.Globalization
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class TitlesProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Makes "
    ''' <summary>
    ''' Returns the validation problems; an empty list means the make was saved and its new id was
    ''' written back onto the argument.
    ''' </summary>
    Public Function AddMake(make As TitleMakeEntity) As List(Of ValidationItem)
        Return _SaveMake(make, True)
    End Function

    ''' <summary>
    ''' Same checks as an add, except the make's own id is excluded from the code clash test and the
    ''' row must already exist.
    ''' </summary>
    Public Function EditMake(make As TitleMakeEntity) As List(Of ValidationItem)
        Return _SaveMake(make, False)
    End Function

    Public Function GetMakes() As List(Of TitleMakeEntity)
        Using context = CreateContext()
            ' AsNoTracking is used because the list is only read, ordered by code.
            Return context.TitleMakes.AsNoTracking().OrderBy(Function(m) m.Code).ToList()
        End Using
    End Function

    Public Sub ActivateMakes(ids As List(Of Integer))
        ' A bulk update; ids with no matching make are ignored.
        _SetMakesActive(ids, True)
    End Sub

    Public Sub DeactivateMakes(ids As List(Of Integer))
        _SetMakesActive(ids, False)
    End Sub

    Public Function IsTitleMakeCodeInUse(code As String) As Boolean
        Using context = CreateContext()
            ' Compares the code with Titles.MakeCode only, so a code that is listed only as a make
            ' counts as unused.
            Return context.Titles.Any(Function(t) t.MakeCode = code)
        End Using
    End Function

    Public Function GetMakesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            ' Inactive makes are shown only when the criteria ask for them. Each item's value is
            ' the code, and its display text is "code - name".
            Return _WithFirstItem(context.TitleMakes.Where(Function(m) criteria.IncludeInactive OrElse m.Active).OrderBy(Function(m) m.Code).
                Select(Function(m) New StringValueComboBoxItem(m.Code, m.Code & " - " & m.Name)).ToList(), criteria)
        End Using
    End Function
#End Region
#Region " Titles "
    ' One past the highest numeric title number; eight digits when formatted.
    Public Function GetNextTitleNumber(formatReturnValue As Boolean) As String
        Using context = CreateContext()
            ' The regex keeps only all-digit numbers, and the length cap of 18 digits keeps the
            ' bigint cast from overflowing. The quoted "Value" alias is the column that
            ' SqlQueryRaw reads for a scalar. Because max over no rows is null, coalesce makes the
            ' first number 1.
            Dim nextNumber As Long = context.Database.SqlQueryRaw(Of Long)(
                "SELECT coalesce(max(title_number::bigint), 0) + 1 AS ""Value"" FROM titles WHERE title_number ~ '^[0-9]+$' AND length(title_number) < 19").Single()
            ' For example, a highest number of 123 gives 124, formatted as "00000124" with D8 or
            ' "124" with D. D8 only pads, so a number with more than eight digits is not cut.
            Return nextNumber.ToString(If(formatReturnValue, "D8", "D"))
        End Using
    End Function

    Public Function DoesTitleNumberExist(titleNumberToCheck As String, titleIdToIgnore As Integer) As Boolean
        Using context = CreateContext()
            ' The title being edited is excluded by its id. For a new title, pass an id no row
            ' has, such as 0.
            Return context.Titles.Any(Function(t) t.TitleNumber = titleNumberToCheck AndAlso t.TitleId <> titleIdToIgnore)
        End Using
    End Function

    Public Sub UpdateTitleType(titleId As Integer, type As String)
        Using context = CreateContext()
            ' ExecuteUpdate writes at once without loading the title; an unknown id changes
            ' nothing.
            context.Titles.Where(Function(t) t.TitleId = titleId).ExecuteUpdate(Sub(s) s.SetProperty(Function(t) t.TitleType, type))
        End Using
    End Sub

    ' The titles issued in the date range; each end is optional.
    Public Function ExportTitlesFile(criteria As TitlesExportCriteria) As List(Of String)
        ' A missing start date falls back to Date.MinValue, and any time of day is dropped.
        Dim fromDate As Date = If(criteria.FromDate, Date.MinValue).Date
        ' The end date becomes the next midnight, for use with "<". For example, an end at 15:00
        ' on day 7 gives day 8 at 00:00. The fallback steps back one day before adding one, so
        ' AddDays(1) cannot overflow.
        Dim toDate As Date = If(criteria.ToDate, Date.MaxValue.AddDays(-1)).Date.AddDays(1)
        Using context = CreateContext()
            ' AsEnumerable moves the string building into .NET after SQL has filtered and sorted.
            ' The delimiter defaults to "|". A null issue date becomes an empty last field,
            ' because String.Join writes Nothing as empty.
            Return context.Titles.Where(Function(t) t.IssueDate >= fromDate AndAlso t.IssueDate < toDate).OrderBy(Function(t) t.TitleNumber).AsEnumerable().
                Select(Function(t) String.Join(If(criteria.Delimiter, "|"), t.TitleNumber, t.TitleType, t.Vin, t.MakeCode, t.Body, t.IssueDate?.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))).ToList()
        End Using
    End Function

    Public Sub UpdateVINReturnCode(titleID As Integer, returnCode As VINTelligenceReturnCodes)
        ' The local time is captured once, before the update runs, and stored as the check date.
        Dim checkedDate As DateTime? = Now
        Using context = CreateContext()
            context.Titles.Where(Function(t) t.TitleId = titleID).
                ExecuteUpdate(Sub(s) s.SetProperty(Function(t) t.VinReturnCode, CInt(returnCode)).SetProperty(Function(t) t.VinCheckedDate, checkedDate))
        End Using
    End Sub

    Public Function GetVINtelligenceInfo(titleID As Integer) As VINtelligenceVINValidationInfo
        Using context = CreateContext()
            ' Returns Nothing for an unknown title. The stored integer code is cast back to the
            ' enum.
            Return context.Titles.Where(Function(t) t.TitleId = titleID).Select(Function(t) New VINtelligenceVINValidationInfo With {
                .VIN = t.Vin, .ReturnCode = CType(t.VinReturnCode, VINTelligenceReturnCodes), .CheckedDate = t.VinCheckedDate}).FirstOrDefault()
        End Using
    End Function

    Public Sub AddEventLog(args As TitleEventLogArgs)
        ' Maps the title-specific arguments onto a general event log entry of item type Title,
        ' with the title id as its item id.
        Call New UtilitiesProcessor(ConnectionString).AddEventLog(New EventLogArgs With {
            .Title = args.Title, .Details = args.Details, .ItemId = args.TitleId, .ItemType = EventItemTypes.Title, .UserId = args.UserId})
    End Sub
#End Region
#Region " Liens "
    Public Function GetLiens(criteria As LienCriteria) As List(Of Lien)
        Using context = CreateContext()
            ' A criteria id of Nothing makes its test compare the column with itself, so that
            ' filter drops out for non-null columns. Unless IncludeReleased is set, only liens
            ' without a release document are returned, ordered by lien id.
            Return context.TitleLiens.AsNoTracking().Where(Function(l) l.TitleId = If(criteria.TitleId, l.TitleId) AndAlso l.DocumentId = If(criteria.DocumentId, l.DocumentId) AndAlso
                (criteria.IncludeReleased OrElse l.ReleaseDocumentId Is Nothing)).OrderBy(Function(l) l.LienId).ToList()
        End Using
    End Function

    Public Function GetTitlesWithUnreleasedLiensByDocumentID(documentId As Integer) As List(Of TitleLien)
        Using context = CreateContext()
            ' Only unreleased liens on the given document are returned, each with its title's
            ' number and VIN, ordered by title number and then lien id.
            Return (From l In context.TitleLiens Join t In context.Titles On l.TitleId Equals t.TitleId
                    Where l.DocumentId = documentId AndAlso l.ReleaseDocumentId Is Nothing Order By t.TitleNumber, l.LienId
                    Select New TitleLien With {.TitleId = t.TitleId, .TitleNumber = t.TitleNumber, .VIN = t.Vin, .LienId = l.LienId, .LienHolder = l.LienHolder}).ToList()
        End Using
    End Function

    Public Sub TerminateAndReleaseLiens(arguments As LienTerminationArguments)
        Dim lienIds = arguments.Liens.Select(Function(l) l.LienId).ToList()
        Using context = CreateContext()
            ' Only liens that are still unreleased get the termination document, so liens that
            ' were already released keep their first release document. The update runs at once,
            ' without loading rows.
            context.TitleLiens.Where(Function(l) lienIds.Contains(l.LienId) AndAlso l.ReleaseDocumentId Is Nothing).
                ExecuteUpdate(Sub(s) s.SetProperty(Function(l) l.ReleaseDocumentId, arguments.TerminationDocumentId))
        End Using
    End Sub

    ' The tags are matched in any case.
    Public Function ReplaceLienTags(stringToFormat As String, lienHolder As String, lienAmount As Decimal, documentNumber As String, recordDate As DateTime) As String
        Dim ignoreCase = StringComparison.OrdinalIgnoreCase
        ' A Nothing template becomes empty. A Nothing value removes its tag. The amount uses the
        ' invariant culture, so 1234.5 becomes "1,234.50" whatever the local settings; the date is
        ' written as MM/dd/yyyy.
        Return If(stringToFormat, String.Empty).Replace("[LIEN_HOLDER]", lienHolder, ignoreCase).
            Replace("[LIEN_AMOUNT]", lienAmount.ToString("#,##0.00", CultureInfo.InvariantCulture), ignoreCase).
            Replace("[DOCUMENT_NUMBER]", documentNumber, ignoreCase).
            Replace("[RECORD_DATE]", recordDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture), ignoreCase)
    End Function
#End Region
#Region " Brand Codes And Bodies "
    Public Function GetBrandCodesForSelection(includeBlankFirstEntry As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Items are ordered by code; each value is the brand code id and each display is "code
            ' - description".
            Dim items = context.BrandCodes.OrderBy(Function(b) b.Code).
                Select(Function(b) New StandardComboBoxItem(b.BrandCodeId, b.Code & " - " & b.Description)).ToList()
            ' The blank first entry has value 0, so callers can tell it apart from any real id.
            If includeBlankFirstEntry Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function

    Public Function IsBrandCodeInUse(codeId As Integer) As Boolean
        Using context = CreateContext()
            ' Checks only titles for the brand code id.
            Return context.Titles.Any(Function(t) t.BrandCodeId = codeId)
        End Using
    End Function

    Public Function GetBodiesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            ' The list is built from distinct non-empty body strings already used on titles,
            ' sorted. Each item uses the body as both its value and its display.
            Return _WithFirstItem(context.Titles.Where(Function(t) t.Body <> "").Select(Function(t) t.Body).Distinct().OrderBy(Function(b) b).
                Select(Function(b) New StringValueComboBoxItem(b, b)).ToList(), criteria)
        End Using
    End Function
#End Region
#Region " Private Methods "
    ' Code and name are required, and the code (in any case) must not be another make's.
    Private Function _SaveMake(make As TitleMakeEntity, isNew As Boolean) As List(Of ValidationItem)
        ' Required fields are checked first, and a failure returns before the database is opened.
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(make.Code) Then items.Add(New ValidationItem("Code", "Required."))
        If String.IsNullOrWhiteSpace(make.Name) Then items.Add(New ValidationItem("Name", "Required."))
        If items.Count > 0 Then Return items
        Using context = CreateContext()
            Dim code As String = make.Code.Trim()
            ' The code is trimmed and compared after upper-casing, so "ab" clashes with "AB". For
            ' a new make any match clashes; for an edit, the make's own row is skipped.
            If context.TitleMakes.Any(Function(m) m.Code.ToUpper() = code.ToUpper() AndAlso (isNew OrElse m.TitleMakeId <> make.TitleMakeId)) Then items.Add(New ValidationItem("Code", "Taken by another make."))
            ' An edit loads the stored row by id; a new make starts as a fresh entity that is
            ' added only after every check passes.
            Dim row = If(isNew, New TitleMakeEntity, context.TitleMakes.Find(make.TitleMakeId))
            If row Is Nothing Then items.Add(New ValidationItem("TitleMakeId", "No such make."))
            ' All the errors found so far are returned together, and nothing is saved.
            If items.Count > 0 Then Return items
            If isNew Then context.TitleMakes.Add(row)
            ' Only Code and Name are copied from the argument. On an edit, the row's other columns
            ' keep their stored values.
            row.Code = code
            row.Name = make.Name.Trim()
            context.SaveChanges()
            ' After SaveChanges the row holds its key, and that key is copied back so callers of
            ' AddMake learn the new id.
            make.TitleMakeId = row.TitleMakeId
        End Using
        Return items
    End Function

    Private Sub _SetMakesActive(ids As List(Of Integer), active As Boolean)
        Using context = CreateContext()
            ' One UPDATE sets Active for all the listed makes at once; an empty list changes
            ' nothing.
            context.TitleMakes.Where(Function(m) ids.Contains(m.TitleMakeId)).ExecuteUpdate(Sub(s) s.SetProperty(Function(m) m.Active, active))
        End Using
    End Sub

    Private Shared Function _WithFirstItem(items As List(Of StringValueComboBoxItem), criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        ' The list is changed in place. The added first item has an empty-string value and the
        ' caller's text.
        If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StringValueComboBoxItem(String.Empty, criteria.AdditionalFirstItemText))
        Return items
    End Function
#End Region
End Class
