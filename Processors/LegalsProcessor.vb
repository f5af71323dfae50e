Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

''' <summary>Legal descriptions: cities, subdivisions, township/range/section, a document's legals.</summary>
Partial Public Class LegalsProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Cities "
    ''' <summary>
    ''' The trimmed name is validated unless ignoreValidation is set. The row is then saved, the
    ''' generated id is copied back to the edit item, and a rename is logged only after a successful
    ''' save.
    ''' </summary>
    Public Function SaveCity(cityEditItem As CityEditItem, ignoreValidation As Boolean, userID As Integer, workstation As String) As List(Of ValidationItem)
        Dim name As String = If(cityEditItem.Name, String.Empty).Trim()
        Using context = CreateContext()
            ' Duplicate names are found case-insensitively, skipping the city being edited.
            Dim items = If(ignoreValidation, New List(Of ValidationItem), _ValidateName(name, context.Cities.Any(Function(c) c.Name.ToLower() = name.ToLower() AndAlso c.CityId <> cityEditItem.CityId)))
            If items.Count > 0 Then Return items
            Dim row = If(context.Cities.Find(cityEditItem.CityId), New CityEntity)
            ' Find returns Nothing for an unknown id, so a new city is added. This happens even
            ' for a non-zero id that matches no row.
            If row.CityId = 0 Then context.Cities.Add(row)
            ' oldName is Nothing for a new row, so adding a city logs nothing.
            Dim oldName As String = row.Name
            row.Name = name
            context.SaveChanges()
            cityEditItem.CityId = row.CityId
            ' The log entry is written through another processor after SaveChanges, so a failed
            ' save logs nothing.
            If oldName IsNot Nothing AndAlso oldName <> name Then _LogRename("City renamed", row.CityId, oldName, name, userID, workstation)
            Return items
        End Using
    End Function

    ''' <summary>Refused while legals name the city or its subdivisions, which go with it (ON DELETE CASCADE).</summary>
    Public Function DeleteCity(cityEditItem As CityEditItem) As List(Of ValidationItem)
        Dim cityId As Integer = cityEditItem.CityId
        Using context = CreateContext()
            ' Counts legals that name the city directly or name one of its subdivisions. A legal
            ' matching both ways is counted once.
            Return _DeleteUnused("CityId", context.Legals.Count(Function(l) l.CityId = cityId OrElse context.Subdivisions.Any(Function(s) s.SubdivisionId = l.SubdivisionId AndAlso s.CityId = cityId)),
                Sub() context.Cities.Where(Function(c) c.CityId = cityId).ExecuteDelete())
        End Using
    End Function

    Public Function GetCityEntities(includeSubdivisions As Boolean) As List(Of CityEntity)
        Using context = CreateContext()
            Dim cities = context.Cities.AsNoTracking().OrderBy(Function(c) c.Name).ToList()
            ' Each city triggers a separate GetSubdivisionGridItems call with its own context.
            If includeSubdivisions Then cities.ForEach(Sub(c) c.Subdivisions = GetSubdivisionGridItems(c.CityId))
            Return cities
        End Using
    End Function

    Public Function GetCityId(cityName As String) As Integer
        Dim name As String = If(cityName, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            ' Returns 0 when no city has the name, compared trimmed and case-insensitively.
            Return context.Cities.Where(Function(c) c.Name.ToLower() = name).Select(Function(c) c.CityId).FirstOrDefault()
        End Using
    End Function

    Public Function GetCityGridItems() As List(Of CityEditItem)
        Using context = CreateContext()
            Return context.Cities.OrderBy(Function(c) c.Name).Select(Function(c) New CityEditItem With {.CityId = c.CityId, .Name = c.Name}).ToList()
        End Using
    End Function
#End Region
#Region " Subdivisions "
    Public Function SaveSubdivision(subdivisionEditItem As SubdivisionEditItem, ignoreValidation As Boolean) As List(Of ValidationItem)
        Dim item = subdivisionEditItem
        Dim name As String = If(item.Name, String.Empty).Trim()
        Using context = CreateContext()
            ' Names must be unique only within the same city, compared case-insensitively. Unlike
            ' SaveCity, renames are not logged here; callers use LogSubdivisionNameChange.
            Dim items = If(ignoreValidation, New List(Of ValidationItem), _ValidateName(name, context.Subdivisions.Any(Function(s) s.Name.ToLower() = name.ToLower() AndAlso s.CityId = item.CityId AndAlso s.SubdivisionId <> item.SubdivisionId)))
            If items.Count > 0 Then Return items
            Dim row = If(context.Subdivisions.Find(item.SubdivisionId), New SubdivisionEditItem)
            If row.SubdivisionId = 0 Then context.Subdivisions.Add(row)
            row.Name = name
            row.CityId = item.CityId
            context.SaveChanges()
            item.SubdivisionId = row.SubdivisionId
            Return items
        End Using
    End Function

    Public Function DeleteSubdivision(subdivisionID As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            ' Deletion is refused while any legal names the subdivision; the message carries the
            ' count.
            Return _DeleteUnused("SubdivisionId", context.Legals.Count(Function(l) l.SubdivisionId = subdivisionID),
                Sub() context.Subdivisions.Where(Function(s) s.SubdivisionId = subdivisionID).ExecuteDelete())
        End Using
    End Function

    Public Function GetSubdivisionCount() As Integer
        Using context = CreateContext()
            Return context.Subdivisions.Count()
        End Using
    End Function

    Public Function GetSubdivisionId(subdivisionName As String) As Integer
        Dim name As String = If(subdivisionName, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            ' When the name exists in several cities, the lowest id wins; 0 means no match.
            Return context.Subdivisions.Where(Function(s) s.Name.ToLower() = name).OrderBy(Function(s) s.SubdivisionId).Select(Function(s) s.SubdivisionId).FirstOrDefault()
        End Using
    End Function

    Public Function GetSubdivisionGridItems(cityId As Integer?) As List(Of SubdivisionEditItem)
        Using context = CreateContext()
            Dim query = context.Subdivisions.AsNoTracking()
            ' A Nothing cityId returns the subdivisions of every city.
            If cityId.HasValue Then query = query.Where(Function(s) s.CityId = cityId.Value)
            Dim items = query.OrderBy(Function(s) s.Name).ToList()
            ' All city names are loaded in one query instead of one per subdivision. A null or
            ' unknown CityId gives an empty CityName.
            Dim cities = context.Cities.ToDictionary(Function(c) c.CityId, Function(c) c.Name)
            items.ForEach(Sub(s) s.CityName = cities.GetValueOrDefault(If(s.CityId, 0), ""))
            Return items
        End Using
    End Function

    Public Sub LogSubdivisionNameChange(subdivisionChangeArgs As SubdivisionNameChangeArgs)
        Dim args = subdivisionChangeArgs
        _LogRename("Subdivision renamed", args.SubdivisionId, args.OldName, args.NewName, args.UserId, args.Workstation)
    End Sub

    Public Sub TruncateSubdivisionsTable()
        Using context = CreateContext()
            ' Empties subdivisions and restarts its id sequence.
            context.Database.ExecuteSqlRaw("TRUNCATE subdivisions RESTART IDENTITY")
        End Using
    End Sub
#End Region
#Region " Township, Range And Section "
    Public Sub SaveTRS(townshipRangeSectionEntity As TownshipRangeSectionEntity)
        Dim trs = townshipRangeSectionEntity
        Using context = CreateContext()
            Dim row = If(context.TownshipRangeSections.Find(trs.TownshipRangeSectionId), New TownshipRangeSectionEntity)
            If row.TownshipRangeSectionId = 0 Then context.TownshipRangeSections.Add(row)
            ' Parts are stored trimmed and upper-cased, the same form _TRSRows filters by and
            ' CreateTRSLookupFromData writes. No duplicate check is made here.
            row.Township = _Clean(trs.Township)
            row.Range = _Clean(trs.Range)
            row.Section = _Clean(trs.Section)
            context.SaveChanges()
            trs.TownshipRangeSectionId = row.TownshipRangeSectionId
        End Using
    End Sub

    Public Function DeleteTRS(trsId As Integer, formattedTownship As String, formattedRange As String, formattedSection As String, ignoreValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            ' Legals hold township, range and section as text, not as a key, so usage is counted
            ' by text match. The formatted arguments must already be trimmed and upper-case to
            ' match. ignoreValidation forces a count of 0, so the delete always runs.
            Return _DeleteUnused("TownshipRangeSectionId", If(ignoreValidation, 0, context.Legals.Count(Function(l) l.Township.Trim().ToUpper() = formattedTownship AndAlso l.Range.Trim().ToUpper() = formattedRange AndAlso l.Section.Trim().ToUpper() = formattedSection)),
                Sub() context.TownshipRangeSections.Where(Function(t) t.TownshipRangeSectionId = trsId).ExecuteDelete())
        End Using
    End Function

    Public Function GetTRSGridItems(criteria As TRSCriteria) As List(Of TRSGridItem)
        ' Sorting runs in memory on numeric sort keys. When UseSectionTownshipRangeOrder is off,
        ' the first key is the constant "" and has no effect, giving township, range, section
        ' order.
        Return _TRSRows(criteria.TownshipFilter, criteria.RangeFilter).OrderBy(Function(t) If(criteria.UseSectionTownshipRangeOrder, ReturnTRSGridSectionSort(t.Section), "")).
            ThenBy(Function(t) ReturnTRSGridTownshipOrRangeSort(t.Township)).ThenBy(Function(t) ReturnTRSGridTownshipOrRangeSort(t.Range)).ThenBy(Function(t) ReturnTRSGridSectionSort(t.Section)).
            Select(Function(t) New TRSGridItem With {.TownshipRangeSectionId = t.TownshipRangeSectionId, .Township = t.Township, .Range = t.Range, .Section = t.Section}).ToList()
    End Function

    ''' <summary>Values number the items from 1.</summary>
    Public Function GetTownshipsForDropdown(includeInitialBlankEntry As Boolean, rangeFilter As String) As List(Of StandardComboBoxItem)
        ' Only townships that occur with the given range are listed; an empty filter lists all.
        Return _DropDown(_TRSRows(Nothing, rangeFilter).Select(Function(t) t.Township), includeInitialBlankEntry)
    End Function

    Public Function GetRangesForDropdown(includeInitialBlankEntry As Boolean, townshipFilter As String) As List(Of StandardComboBoxItem)
        Return _DropDown(_TRSRows(townshipFilter, Nothing).Select(Function(t) t.Range), includeInitialBlankEntry)
    End Function

    Public Sub CreateTRSLookupFromData()
        Using context = CreateContext()
            ' Copies each distinct trimmed, upper-cased triple from legals where all three parts
            ' are non-blank. ON CONFLICT DO NOTHING skips rows that hit a unique constraint
            ' instead of failing the whole insert.
            context.Database.ExecuteSqlRaw("INSERT INTO township_range_sections (township, range, section) " &
                "SELECT DISTINCT upper(trim(township)), upper(trim(range)), upper(trim(section)) FROM legals " &
                "WHERE trim(township) <> '' AND trim(range) <> '' AND trim(section) <> '' ON CONFLICT DO NOTHING")
        End Using
    End Sub
#End Region
#Region " TRS Formatting "
    ''' <summary>A key that sorts by number, fraction, then the rest: "2N" gives "0002.000N", before "0010.000N" of "10N".</summary>
    Public Function ReturnTRSGridTownshipOrRangeSort(initialSortString As String) As String
        Return _SortKey(initialSortString, 4)
    End Function

    ''' <summary>As the township sort, with sections numbered to 2 digits: "5" gives "05.000".</summary>
    Public Function ReturnTRSGridSectionSort(initialSortString As String) As String
        Return _SortKey(initialSortString, 2)
    End Function

    ''' <summary>The fraction written in a value, "1/2" of "2 1/2N"; empty when there is none.</summary>
    Public Function ReturnTRSGridFraction(initialValue As String) As String
        Dim match = _Parse(initialValue)
        Return If(match.Groups(2).Success, $"{match.Groups(2).Value}/{match.Groups(3).Value}", String.Empty)
    End Function
#End Region
#Region " Document Legals "
    Public Function GetDocumentLegals(documentId As Long) As List(Of Legal)
        ' CInt throws OverflowException for a document id outside the Integer range.
        Return GetLegalsByDocumentId(New LegalsCriteria With {.DocumentIdFilter = {CInt(documentId)}.ToList()})
    End Function

    Public Function GetLegalsByDocumentId(criteria As LegalsCriteria) As List(Of Legal)
        ' A missing filter becomes an empty list, which matches no legals.
        Dim ids = If(criteria.DocumentIdFilter, New List(Of Integer))
        Using context = CreateContext()
            Return context.Legals.AsNoTracking().Where(Function(l) ids.Contains(l.DocumentId)).OrderBy(Function(l) l.DocumentId).ThenBy(Function(l) l.SortOrder).ThenBy(Function(l) l.LegalId).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Renumbers the legals of each document in the inclusive id range as 1, 2, 3… and keeps their
    ''' present order. Returns the count SaveChanges reports.
    ''' </summary>
    Public Function CorrectLegalSorts(startingDocumentId As Long, endingDocumentId As Long) As Integer
        Using context = CreateContext()
            ' Ties on SortOrder are broken by LegalId. For example, sort orders 5, 5, 9 on ids 12,
            ' 10, 3 become id 10 → 1, id 12 → 2, id 3 → 3.
            context.Legals.Where(Function(l) l.DocumentId >= startingDocumentId AndAlso l.DocumentId <= endingDocumentId).AsEnumerable().GroupBy(Function(l) l.DocumentId).
                SelectMany(Function(g) g.OrderBy(Function(l) l.SortOrder).ThenBy(Function(l) l.LegalId).Select(Function(l, i) (Legal:=l, SortOrder:=i + 1))).
                ToList().ForEach(Sub(n) n.Legal.SortOrder = n.SortOrder)
            ' Only the legals whose number changed are written.
            Return context.SaveChanges()
        End Using
    End Function

    Public Function GetSurveyNamesForDropDown() As List(Of String)
        Using context = CreateContext()
            ' Names are trimmed before Distinct, so "Smith " and "Smith" count as one entry; blank
            ' and null names are left out.
            Return context.Legals.Where(Function(l) l.SurveyName IsNot Nothing AndAlso l.SurveyName.Trim() <> "").Select(Function(l) l.SurveyName.Trim()).Distinct().OrderBy(Function(n) n).ToList()
        End Using
    End Function

    ' legals.notes holds 500 characters.
    Public Function TruncateNotes(notes As String) As String
        ' For Nothing, notes?.Length is Nothing, the comparison is not True, and Nothing is
        ' returned unchanged.
        Return If(notes?.Length > 500, notes.Substring(0, 500), notes)
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _ValidateName(name As String, taken As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        ' Both messages can be returned together.
        If name.Length = 0 Then items.Add(New ValidationItem("Name", "A name is needed."))
        If taken Then items.Add(New ValidationItem("Name", $"{name} is taken."))
        Return items
    End Function

    Private Shared Function _DeleteUnused(propertyName As String, uses As Integer, delete As Action) As List(Of ValidationItem)
        ' The caller evaluates the usage count before this call, so the count query always runs
        ' before the delete action.
        If uses > 0 Then Return New List(Of ValidationItem) From {New ValidationItem(propertyName, $"{uses} legal(s) use it.")}
        delete()
        Return New List(Of ValidationItem)
    End Function

    Private Sub _LogRename(title As String, itemId As Integer, oldName As String, newName As String, userId As Integer, workstation As String)
        ' The log goes through a new UtilitiesProcessor on the same connection string, outside the
        ' caller's context.
        Call New UtilitiesProcessor(ConnectionString).AddEventLog(New EventLogArgs With {.Title = title, .Details = $"{oldName} -> {newName}", .ItemId = itemId,
            .ItemType = EventItemTypes.General, .UserId = userId, .Workstation = workstation})
    End Sub

    Private Function _TRSRows(township As String, range As String) As List(Of TownshipRangeSectionEntity)
        Dim t As String = _Clean(township), r As String = _Clean(range)
        Using context = CreateContext()
            ' An empty or Nothing filter leaves that part unfiltered. Filters are cleaned first to
            ' match the stored form.
            Return context.TownshipRangeSections.AsNoTracking().Where(Function(x) (t = "" OrElse x.Township = t) AndAlso (r = "" OrElse x.Range = r)).ToList()
        End Using
    End Function

    Private Function _DropDown(values As IEnumerable(Of String), includeBlank As Boolean) As List(Of StandardComboBoxItem)
        ' Values are positions in the sorted distinct list, starting at 1, not row ids. The same
        ' township can therefore get a different value under another filter. The blank entry gets
        ' 0.
        Dim items = values.Distinct().OrderBy(Function(v) ReturnTRSGridTownshipOrRangeSort(v)).Select(Function(v, i) New StandardComboBoxItem(i + 1, v)).ToList()
        If includeBlank Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
        Return items
    End Function

    Private Shared Function _Clean(value As String) As String
        Return If(value, String.Empty).Trim().ToUpperInvariant()
    End Function

    ' Groups: 1 the whole number (never a fraction's numerator), 2 and 3 a fraction's numerator and denominator, 4 the rest.
    Private Shared Function _Parse(value As String) As Match
        ' For example, "2 1/2N" gives group 1 "2", groups 2 and 3 "1" and "2", and group 4 "N".
        ' The lookahead keeps "1/2N" from treating its 1 as a whole number, so group 1 is empty.
        Return Regex.Match(_Clean(value), "^((?:\d+(?!\d*/))?)\s*(?:(\d+)/(\d+))?\s*(.*)$")
    End Function

    Private Shared Function _SortKey(value As String, digits As Integer) As String
        Dim match = _Parse(value)
        ' A zero denominator counts as no fraction: "1/0" gives 0.
        Dim fraction As Decimal = If(match.Groups(2).Success AndAlso CInt(match.Groups(3).Value) > 0, CDec(match.Groups(2).Value) / CDec(match.Groups(3).Value), 0D)
        ' The fraction becomes thousandths: "2 1/2N" with 4 digits gives "0002.500N", and 2/3
        ' rounds to 667. A whole number wider than digits is not cut, so "12345" gives
        ' "12345.000".
        Return $"{match.Groups(1).Value.PadLeft(digits, "0"c)}.{CInt(fraction * 1000) Mod 1000:000}{match.Groups(4).Value}"
    End Function
#End Region
End Class
