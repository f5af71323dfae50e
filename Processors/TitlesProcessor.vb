Imports System.Globalization
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' Vehicle titles: makes, bodies and brand codes, title numbers, liens and their release, the
''' titles export and the stored VIN check results.
''' </summary>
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
    Public Function AddMake(titleMakeEntity As TitleMakeEntity) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim items = _ValidateMake(context, titleMakeEntity)
            If items.Count > 0 Then Return items
            Dim row As New TitleMakeEntity With {.Code = titleMakeEntity.Code.Trim(), .Name = titleMakeEntity.Name.Trim(), .Active = True}
            context.TitleMakes.Add(row)
            context.SaveChanges()
            titleMakeEntity.TitleMakeId = row.TitleMakeId
            Return items
        End Using
    End Function

    Public Function EditMake(titleMakeEntity As TitleMakeEntity) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim items = _ValidateMake(context, titleMakeEntity)
            Dim row = context.TitleMakes.Find(titleMakeEntity.TitleMakeId)
            If row Is Nothing Then items.Add(New ValidationItem("TitleMakeId", "The make does not exist."))
            If items.Count > 0 Then Return items
            row.Code = titleMakeEntity.Code.Trim()
            row.Name = titleMakeEntity.Name.Trim()
            context.SaveChanges()
            Return items
        End Using
    End Function

    Public Function GetMakes() As List(Of TitleMakeEntity)
        Using context = CreateContext()
            Return context.TitleMakes.AsNoTracking().OrderBy(Function(m) m.Code).ToList()
        End Using
    End Function

    Public Sub ActivateMakes(ids As List(Of Integer))
        _SetMakesActive(ids, True)
    End Sub

    Public Sub DeactivateMakes(ids As List(Of Integer))
        _SetMakesActive(ids, False)
    End Sub

    ''' <summary>True when a title names the make code.</summary>
    Public Function IsTitleMakeCodeInUse(code As String) As Boolean
        Using context = CreateContext()
            Return context.Titles.Any(Function(t) t.MakeCode = code)
        End Using
    End Function

    ''' <summary>Make codes with their names; active makes only unless the criteria ask for all.</summary>
    Public Function GetMakesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            Dim items = context.TitleMakes.AsNoTracking().Where(Function(m) criteria.IncludeInactive OrElse m.Active).
                OrderBy(Function(m) m.Code).AsEnumerable().Select(Function(m) New StringValueComboBoxItem(m.Code, $"{m.Code} - {m.Name}")).ToList()
            Return _WithFirstItem(items, criteria)
        End Using
    End Function
#End Region
#Region " Title Numbers "
    ''' <summary>One past the highest numeric title number; formatted as eight digits when asked.</summary>
    Public Function GetNextTitleNumber(formatReturnValue As Boolean) As String
        Dim highest As Long
        Using context = CreateContext()
            highest = context.Database.SqlQueryRaw(Of Long)("SELECT coalesce(max(title_number::bigint), 0) AS ""Value"" FROM titles WHERE title_number ~ '^[0-9]+$' AND length(title_number) < 19").Single()
        End Using
        Return If(formatReturnValue, (highest + 1).ToString("D8"), (highest + 1).ToString())
    End Function

    Public Function DoesTitleNumberExist(titleNumberToCheck As String, titleIdToIgnore As Integer) As Boolean
        Using context = CreateContext()
            Return context.Titles.Any(Function(t) t.TitleNumber = titleNumberToCheck AndAlso t.TitleId <> titleIdToIgnore)
        End Using
    End Function

    Public Sub UpdateTitleType(titleId As Integer, type As String)
        Using context = CreateContext()
            context.Titles.Where(Function(t) t.TitleId = titleId).ExecuteUpdate(Sub(s) s.SetProperty(Function(t) t.TitleType, type))
        End Using
    End Sub
#End Region
#Region " Liens "
    Public Function GetLiens(criteria As LienCriteria) As List(Of Lien)
        Using context = CreateContext()
            Dim query = From l In context.TitleLiens.AsNoTracking() Join t In context.Titles On l.TitleId Equals t.TitleId Select l, t.TitleNumber
            If criteria.TitleId.HasValue Then
                Dim titleId As Integer = criteria.TitleId.Value
                query = query.Where(Function(x) x.l.TitleId = titleId)
            End If
            If criteria.DocumentId.HasValue Then
                Dim documentId As Integer = criteria.DocumentId.Value
                query = query.Where(Function(x) x.l.DocumentId = documentId)
            End If
            If Not String.IsNullOrWhiteSpace(criteria.LienHolder) Then
                Dim holder As String = criteria.LienHolder.Trim().ToLower()
                query = query.Where(Function(x) x.l.LienHolder.ToLower().Contains(holder))
            End If
            If Not criteria.IncludeReleased Then query = query.Where(Function(x) x.l.ReleaseDocumentId Is Nothing)
            Dim liens = query.OrderBy(Function(x) x.l.TitleLienId).AsEnumerable().Select(Function(x) New Lien With {
                .LienId = x.l.TitleLienId, .TitleId = x.l.TitleId, .TitleNumber = x.TitleNumber, .LienHolder = x.l.LienHolder,
                .LienAmount = x.l.LienAmount, .DocumentId = x.l.DocumentId, .ReleaseDocumentId = x.l.ReleaseDocumentId,
                .ReleaseDate = x.l.ReleaseDate}).ToList()
            Dim ids As Integer() = liens.Select(Function(l) l.DocumentId).Distinct().ToArray()
            Dim documents = context.Database.SqlQuery(Of DocumentNumberRow)(
                $"SELECT document_id, document_number, record_date FROM documents WHERE document_id = ANY({ids})").ToDictionary(Function(d) d.DocumentId)
            For Each lien In liens
                Dim document As DocumentNumberRow = Nothing
                If documents.TryGetValue(lien.DocumentId, document) Then
                    lien.DocumentNumber = document.DocumentNumber
                    lien.RecordDate = document.RecordDate
                End If
            Next
            Return liens
        End Using
    End Function

    ''' <summary>The liens recorded by the document that are not released yet, each with its title.</summary>
    Public Function GetTitlesWithUnreleasedLiensByDocumentID(documentId As Integer) As List(Of TitleLien)
        Using context = CreateContext()
            Return (From l In context.TitleLiens.AsNoTracking() Join t In context.Titles On l.TitleId Equals t.TitleId
                    Where l.DocumentId = documentId AndAlso l.ReleaseDocumentId Is Nothing
                    Order By t.TitleNumber, l.TitleLienId
                    Select New TitleLien With {.TitleId = t.TitleId, .TitleNumber = t.TitleNumber, .VIN = t.Vin, .LienId = l.TitleLienId,
                                               .LienHolder = l.LienHolder, .LienAmount = l.LienAmount}).ToList()
        End Using
    End Function

    ''' <summary>Releases each lien given that is still open, by the termination document, today.</summary>
    Public Sub TerminateAndReleaseLiens(arguments As LienTerminationArguments)
        Dim lienIds As List(Of Integer) = arguments.Liens.Select(Function(l) l.LienId).ToList()
        Dim terminationId As Integer = arguments.TerminationDocumentId.Value
        Using context = CreateContext()
            context.TitleLiens.Where(Function(l) lienIds.Contains(l.TitleLienId) AndAlso l.ReleaseDocumentId Is Nothing).
                ExecuteUpdate(Sub(s) s.SetProperty(Function(l) l.ReleaseDocumentId, CType(terminationId, Integer?)).
                                       SetProperty(Function(l) l.ReleaseDate, CType(Today, DateTime?)))
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the tags [LIEN_HOLDER], [LIEN_AMOUNT], [DOCUMENT_NUMBER] and [RECORD_DATE], in any
    ''' case, by the values given.
    ''' </summary>
    Public Function ReplaceLienTags(stringToFormat As String, lienHolder As String, lienAmount As Decimal, documentNumber As String, recordDate As DateTime) As String
        If String.IsNullOrEmpty(stringToFormat) Then Return String.Empty
        Return stringToFormat.
            Replace("[LIEN_HOLDER]", If(lienHolder, String.Empty), StringComparison.OrdinalIgnoreCase).
            Replace("[LIEN_AMOUNT]", lienAmount.ToString("#,##0.00", CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase).
            Replace("[DOCUMENT_NUMBER]", If(documentNumber, String.Empty), StringComparison.OrdinalIgnoreCase).
            Replace("[RECORD_DATE]", recordDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
    End Function
#End Region
#Region " Export "
    ''' <summary>
    ''' One line per title issued in the range, by title number: number, type, VIN, year, make, model,
    ''' body, brand codes (comma separated), owner, issue date and the count of open liens.
    ''' </summary>
    Public Function ExportTitlesFile(criteria As TitlesExportCriteria) As List(Of String)
        Dim delimiter As String = If(String.IsNullOrEmpty(criteria.Delimiter), "|", criteria.Delimiter)
        Dim lines As New List(Of String)
        If criteria.IncludeHeader Then
            lines.Add(String.Join(delimiter, {"TitleNumber", "TitleType", "VIN", "Year", "Make", "Model", "Body", "Brands", "Owner", "IssueDate", "OpenLiens"}))
        End If
        Using context = CreateContext()
            Dim titles = context.Titles.AsNoTracking()
            If criteria.FromDate.HasValue Then
                Dim fromDate As DateTime = criteria.FromDate.Value.Date
                titles = titles.Where(Function(t) t.IssueDate >= fromDate)
            End If
            If criteria.ToDate.HasValue Then
                Dim toDate As DateTime = criteria.ToDate.Value.Date.AddDays(1)
                titles = titles.Where(Function(t) t.IssueDate < toDate)
            End If
            Dim rows = titles.OrderBy(Function(t) t.TitleNumber).ToList()
            Dim ids = rows.Select(Function(t) t.TitleId).ToList()
            Dim brands = (From b In context.TitleBrands Join c In context.BrandCodes On b.BrandCodeId Equals c.BrandCodeId
                          Where ids.Contains(b.TitleId) Select b.TitleId, c.Code).ToList().ToLookup(Function(b) b.TitleId, Function(b) b.Code)
            Dim openLiens = context.TitleLiens.Where(Function(l) ids.Contains(l.TitleId) AndAlso l.ReleaseDocumentId Is Nothing).
                GroupBy(Function(l) l.TitleId).Select(Function(g) New With {g.Key, .Count = g.Count()}).ToDictionary(Function(g) g.Key, Function(g) g.Count)
            For Each t In rows
                lines.Add(String.Join(delimiter, {t.TitleNumber, t.TitleType, t.Vin, t.VehicleYear?.ToString(), t.MakeCode, t.Model, t.Body,
                                                  String.Join(",", brands(t.TitleId).Order()), t.OwnerName,
                                                  t.IssueDate?.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture),
                                                  openLiens.GetValueOrDefault(t.TitleId).ToString()}))
            Next
        End Using
        Return lines
    End Function
#End Region
#Region " Brand Codes And Bodies "
    Public Function GetBrandCodesForSelection(includeBlankFirstEntry As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.BrandCodes.AsNoTracking().Where(Function(b) b.Active).OrderBy(Function(b) b.Code).AsEnumerable().
                Select(Function(b) New StandardComboBoxItem(b.BrandCodeId, $"{b.Code} - {b.Description}")).ToList()
            If includeBlankFirstEntry Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function

    Public Function IsBrandCodeInUse(codeId As Integer) As Boolean
        Using context = CreateContext()
            Return context.TitleBrands.Any(Function(b) b.BrandCodeId = codeId)
        End Using
    End Function

    Public Function GetBodiesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            Dim items = context.TitleBodies.AsNoTracking().OrderBy(Function(b) b.Code).AsEnumerable().
                Select(Function(b) New StringValueComboBoxItem(b.Code, $"{b.Code} - {b.Description}")).ToList()
            Return _WithFirstItem(items, criteria)
        End Using
    End Function
#End Region
#Region " VIN Checks "
    Public Sub UpdateVINReturnCode(titleID As Integer, returnCode As VINTelligenceReturnCodes)
        Using context = CreateContext()
            context.Titles.Where(Function(t) t.TitleId = titleID).
                ExecuteUpdate(Sub(s) s.SetProperty(Function(t) t.VinReturnCode, CInt(returnCode)).SetProperty(Function(t) t.VinCheckedDate, CType(Now, DateTime?)))
        End Using
    End Sub

    ''' <summary>The check result stored on the title, or Nothing when there is no such title.</summary>
    Public Function GetVINtelligenceInfo(titleID As Integer) As VINtelligenceVINValidationInfo
        Using context = CreateContext()
            Dim title = context.Titles.AsNoTracking().FirstOrDefault(Function(t) t.TitleId = titleID)
            If title Is Nothing Then Return Nothing
            Return New VINtelligenceVINValidationInfo With {.TitleId = title.TitleId, .VIN = title.Vin,
                .ReturnCode = CType(title.VinReturnCode, VINTelligenceReturnCodes), .CheckedDate = title.VinCheckedDate}
        End Using
    End Function
#End Region
#Region " Event Log "
    Public Sub AddEventLog(args As TitleEventLogArgs)
        Call New UtilitiesProcessor(ConnectionString).AddEventLog(New EventLogArgs With {
            .Title = args.Title, .Details = args.Details, .ItemId = args.TitleId, .ItemType = EventItemTypes.Title, .UserId = args.UserId})
    End Sub
#End Region
#Region " Private Methods "
    Private Shared Function _ValidateMake(context As DocuProContext, make As TitleMakeEntity) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(make.Code) Then items.Add(New ValidationItem("Code", "A code is required."))
        If String.IsNullOrWhiteSpace(make.Name) Then items.Add(New ValidationItem("Name", "A name is required."))
        If items.Count = 0 Then
            Dim code As String = make.Code.Trim().ToUpper()
            Dim id As Integer = make.TitleMakeId
            If context.TitleMakes.Any(Function(m) m.Code.ToUpper() = code AndAlso m.TitleMakeId <> id) Then
                items.Add(New ValidationItem("Code", $"The code {make.Code.Trim()} is taken by another make."))
            End If
        End If
        Return items
    End Function

    Private Sub _SetMakesActive(ids As List(Of Integer), active As Boolean)
        Using context = CreateContext()
            context.TitleMakes.Where(Function(m) ids.Contains(m.TitleMakeId)).ExecuteUpdate(Sub(s) s.SetProperty(Function(m) m.Active, active))
        End Using
    End Sub

    Private Shared Function _WithFirstItem(items As List(Of StringValueComboBoxItem), criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StringValueComboBoxItem(String.Empty, If(criteria.AdditionalFirstItemText, String.Empty)))
        Return items
    End Function
#End Region
End Class
