Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Processors.Data
Imports Xunit

''' <summary>
''' All tests share the class fixture's database, so options, zip codes and other rows written by
''' one test stay visible to later ones.
''' </summary>
Public Class UtilitiesServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As UtilitiesService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New UtilitiesService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Options_UserValueOverridesOfficeValue_AndBooleansFallBack()
        _service.SetOption(New OptionCriteria With {.OptionKey = "email_port", .OptionValue = "25"})
        _service.SetOption(New OptionCriteria With {.OptionKey = "email_port", .OptionValue = "587", .UserId = 1})
        Assert.Equal("587", _service.GetOption(New OptionCriteria With {.OptionKey = "email_port", .UserId = 1}))
        ' User 2 has no value of its own, so it falls back to the office-wide "25".
        Assert.Equal("25", _service.GetOption(New OptionCriteria With {.OptionKey = "email_port", .UserId = 2}))
        Assert.Equal("25", _service.GetGlobalOption("email_port"))
        Assert.True(_service.DoesOptionExist(New OptionCriteria With {.OptionKey = "email_port", .UserId = 1}))
        ' DoesOptionExist checks only the user's own row and does not count the office-wide
        ' fallback.
        Assert.False(_service.DoesOptionExist(New OptionCriteria With {.OptionKey = "email_port", .UserId = 2}))
        _service.SetOption(New OptionCriteria With {.OptionKey = "email_ssl", .OptionValue = "1"})
        ' The single-argument constructor sets the key; the stored "1" reads as True.
        Assert.True(_service.GetBooleanOption(New OptionCriteria("email_ssl")))
        ' An option never stored returns DefaultBooleanValue.
        Assert.True(_service.GetBooleanOption(New OptionCriteria With {.OptionKey = "never_set", .DefaultBooleanValue = True}))
        ' A key that is only whitespace throws.
        Assert.Throws(Of ArgumentException)(Sub() _service.GetOption(New OptionCriteria With {.OptionKey = " "}))
    End Sub

    <Fact>
    Public Sub Schema_AllScriptsRan_NonePending()
        Assert.Equal(0, _service.GetPendingMigrationsCount())
        Assert.Empty(_service.GetPendingDBUpdatesList())
        Assert.True(_service.GetNumberOfMigrationsRan() >= 1)
        ' Running a script that has already been applied again does not throw; an unknown script
        ' name throws ArgumentException.
        _service.UpdateDatabase("0001")
        Assert.Throws(Of ArgumentException)(Sub() _service.UpdateDatabase("9999_Missing"))
    End Sub

    <Fact>
    Public Sub Upkeep_BackupWritesDump_ServerClockAnswers()
        ' A fresh folder, so that Single below sees only this backup's file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        _service.BackupDatabase(folder, _db.DatabaseName, "1.2")
        Dim dump As String = Directory.GetFiles(folder).Single()
        ' The dump's file name starts with the database name and the version, each followed by
        ' "_".
        Assert.StartsWith(_db.DatabaseName & "_1.2_", Path.GetFileName(dump))
        ' The dump holds the schema as SQL, not only the data.
        Assert.Contains("CREATE TABLE public.options", File.ReadAllText(dump))
        Directory.Delete(folder, True)
        _service.RebuildDatabaseIndexes()
        Assert.True(_service.DoesDatabaseHaveRecordSyncQueueTables())
        ' The server's clock must be within five minutes of this machine's clock.
        Assert.InRange(_service.GetServerDateAndTime(), Now.AddMinutes(-5), Now.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub Connections_BuildAndTest()
        Dim withPassword As String = _service.CreateConnectionString("db1", "recorder", False, "clerk", "secret")
        Assert.Contains("Username=clerk", withPassword)
        Assert.Contains("Password=secret", withPassword)
        ' With integrated security set to True, the user name and password are left out.
        Assert.DoesNotContain("clerk", _service.CreateConnectionString("db1", "recorder", True, "clerk", "secret"))
        Assert.True(_service.TestDatabaseConnection("127.0.0.1", _db.DatabaseName))
        ' A missing database returns False rather than throwing.
        Assert.False(_service.TestDatabaseConnection("127.0.0.1", "no_such_database_here"))
    End Sub

    <Fact>
    Public Sub ServerAndWorkstationDetails_AreStored()
        _service.UpdateDocuProServerInfo(New DPServerInfoArgs With {.ServerName = "srv", .InstallPath = "/opt/dp", .DocuProVersion = "3.1"})
        _service.UpdateWorkstationDetails("3.1")
        _service.UpdateWorkstationDetails("3.2")
        Using context = _db.CreateContext()
            Assert.Equal("srv", context.ServerInfos.Single().ServerName)
            ' Workstations are keyed by machine name, so the second call updates the row instead
            ' of adding a new one.
            Assert.Equal("3.2", context.Workstations.Find(Environment.MachineName).DocuProVersion)
        End Using
    End Sub

    <Fact>
    Public Sub NameParts_ForEachFormat()
        ' In FirstMiddleLast, the tokens are first, middle and last in that order, and a trailing
        ' token is the suffix.
        Assert.Equal("John", _service.GetFirstNameFromFullNameString("John Allen Smith Jr", NameFormats.FirstMiddleLast))
        Assert.Equal("Allen", _service.GetMiddleNameFromFullNameString("John Allen Smith Jr", NameFormats.FirstMiddleLast))
        Assert.Equal("Smith", _service.GetLastNameFromFullNameString("John Allen Smith Jr", NameFormats.FirstMiddleLast))
        Assert.Equal("Jr", _service.GetSuffixFromFullNameString("John Allen Smith Jr", NameFormats.FirstMiddleLast))
        ' In LastFirstMiddle, the part before the comma is the last name, then first and middle
        ' follow, with the suffix at the end.
        Assert.Equal("Smith", _service.GetLastNameFromFullNameString("Smith, John Allen III", NameFormats.LastFirstMiddle))
        Assert.Equal("John", _service.GetFirstNameFromFullNameString("Smith, John Allen III", NameFormats.LastFirstMiddle))
        Assert.Equal("Allen", _service.GetMiddleNameFromFullNameString("Smith, John Allen III", NameFormats.LastFirstMiddle))
        Assert.Equal("III", _service.GetSuffixFromFullNameString("Smith, John Allen III", NameFormats.LastFirstMiddle))
        ' The comma ends a last name of several words.
        Assert.Equal("Van Buren|Martin|", String.Join("|", _service.GetLastNameFromFullNameString("Van Buren, Martin", NameFormats.LastFirstMiddle),
            _service.GetFirstNameFromFullNameString("Van Buren, Martin", NameFormats.LastFirstMiddle), _service.GetMiddleNameFromFullNameString("Van Buren, Martin", NameFormats.LastFirstMiddle)))
        ' Without a comma, the first token is still taken as the last name and the second as the
        ' first name.
        Assert.Equal("Doe|Jane", _service.GetLastNameFromFullNameString("Doe Jane", NameFormats.LastFirstMiddle) & "|" & _service.GetFirstNameFromFullNameString("Doe Jane", NameFormats.LastFirstMiddle))
    End Sub

    <Fact>
    Public Sub PageRanges_ParseDisplayAndReportBadInput()
        ' "1-3, 5" expands to 1, 2, 3 and 5. An empty string means every page from 1 to the page
        ' count.
        Assert.Equal({1, 2, 3, 5}, _service.InterpretPageRange("1-3, 5", 10))
        Assert.Equal({1, 2, 3}, _service.InterpretPageRange("", 3))
        Dim bad = _service.ParsePrintRangeStringIntoPagesToPrint("2-x", 10)
        ' Bad text marks the result invalid and leaves PagesToPrint empty instead of throwing.
        Assert.False(bad.IsValid)
        Assert.Empty(bad.PagesToPrint)
        ' A range running past the 10-page count is invalid.
        Assert.False(_service.ParsePrintRangeStringIntoPagesToPrint("8-12", 10).IsValid)
        ' Pages are sorted first, and runs of consecutive pages collapse: {8, 1, 2, 3, 5, 7} gives
        ' "1-3, 5, 7-8".
        Assert.Equal("1-3, 5, 7-8", _service.GetPageRangeDisplayString(New List(Of Integer) From {8, 1, 2, 3, 5, 7}))
    End Sub

    <Fact>
    Public Sub Secrets_RoundTripAndHash()
        Dim secret As String = _service.EncryptString("p@ss word")
        Assert.NotEqual("p@ss word", secret)
        Assert.Equal("p@ss word", _service.DecryptString(secret))
        ' The same input always gives the same hash, and a one-letter change gives a different
        ' one.
        Assert.Equal(_service.Hash("abc"), _service.Hash("abc"))
        Assert.NotEqual(_service.Hash("abc"), _service.Hash("abd"))
        ' An empty string throws instead of decrypting to empty.
        Assert.Throws(Of ArgumentException)(Sub() _service.DecryptString(""))
    End Sub

    <Fact>
    Public Sub ZipCodes_AddSaveAndGet()
        _service.AddZipCode(New ZipCodeEntity With {.ZipCode = "49503", .City = "Grand Rapids", .State = "MI"})
        ' Saving a zip code that already exists updates its row, so the county set here is read
        ' back.
        _service.SaveZipCode(New ZipCodeEntity With {.ZipCode = "49503", .City = "Grand Rapids", .State = "MI", .County = "Kent"})
        Assert.Equal("Kent", _service.GetZipCodeEntity("49503").County)
        ' An unknown zip code returns Nothing rather than throwing.
        Assert.Null(_service.GetZipCodeEntity("00000"))
    End Sub

    <Fact>
    Public Sub States_ReferenceDataLookups()
        Dim states = _service.GetStatesForSelection(True)
        Assert.Equal(String.Empty, states(0).Display)
        ' The 52 entries include the blank entry at the start.
        Assert.Equal(52, states.Count)
        Dim michigan = _service.GetStatesForSelection_AbbreviationAndName(False).Single(Function(s) s.Abbreviation = "MI")
        Assert.Equal("Michigan", _service.GetStateEntity(New StateCriteria With {.StateId = michigan.Value}).Name)
        ' Abbreviation lookup ignores case.
        Assert.Equal(michigan.Value, _service.GetStateEntity(New StateCriteria With {.StateAbbreviation = "mi"}).StateId)
    End Sub

    <Fact>
    Public Sub ExportProfiles_CopyListAndDelete()
        Dim sourceId As Integer
        Using context = _db.CreateContext()
            Dim profile As New ExportProfile With {.Name = "Daily", .WorkstationName = "ws1", .Settings = "csv"}
            context.ExportProfiles.Add(profile)
            context.SaveChanges()
            sourceId = profile.ExportProfileId
        End Using
        ' The copy keeps the name "Daily" but belongs to workstation ws2, and the call returns the
        ' new profile's id.
        Dim copyId = _service.CopyExportProfile(New CopyExportProfileArgs With {.ProfileId = sourceId, .NewProfileName = "Daily", .WorkstationName = "ws2"})
        Assert.True(_service.DoesExportProfileExistForWorkstation("Daily", "ws2"))
        Dim items = _service.GetExportProfileComboBoxItems(New ExportProfileCriteria With {.WorkstationName = "ws2", .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(none)"})
        ' Only ws2's profiles are listed, after the extra first item.
        Assert.Equal({"(none)", "Daily"}, items.Select(Function(i) i.Display))
        _service.DeleteExportProfile(copyId)
        Assert.False(_service.DoesExportProfileExistForWorkstation("Daily", "ws2"))
    End Sub

    <Fact>
    Public Sub EventLog_EntryIsStored()
        _service.AddEventLog(New EventLogArgs With {.Title = "Printed", .Details = "3 pages", .ItemId = 42, .ItemType = EventItemTypes.Document, .UserId = 1})
        Using context = _db.CreateContext()
            Dim entry = context.EventLogs.Single(Function(e) e.ItemId = 42)
            Assert.Equal(EventItemTypes.Document, entry.ItemType)
            ' The workstation is filled in from this machine's name.
            Assert.Equal(Environment.MachineName, entry.Workstation)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultZoom_PerWorkstation()
        ' An unsaved zoom reads as an empty string, not Nothing.
        Assert.Equal(String.Empty, _service.GetDefaultZoom(DefaultZoomTypes.ImageViewer, "ws1"))
        _service.SaveDefaultZoom(DefaultZoomTypes.ImageViewer, "ws1", "75%")
        _service.SaveDefaultZoom(DefaultZoomTypes.ImageViewer, "ws1", "100%")
        ' The second save overwrites the first for the same type and workstation; other
        ' workstations are unaffected.
        Assert.Equal("100%", _service.GetDefaultZoom(DefaultZoomTypes.ImageViewer, "ws1"))
        Assert.Equal(String.Empty, _service.GetDefaultZoom(DefaultZoomTypes.ImageViewer, "ws2"))
    End Sub

    <Fact>
    Public Sub StartPage_ReadsOptionsAndRights()
        _service.SetOption(New OptionCriteria With {.OptionKey = "max_locate_docs", .OptionValue = "30"})
        _service.SetOption(New OptionCriteria With {.OptionKey = "legal_custom1_label", .OptionValue = "Parcel"})
        _service.SetOption(New OptionCriteria With {.OptionKey = "show_custom2", .OptionValue = "True"})
        Dim info = _service.GetStartPageInitializationInfo(1)
        ' MaxRecords stays 400 after max_locate_docs is set to 30.
        Assert.Equal(400, info.MaxRecords)
        ' With no option stored, the assessor label keeps its default text.
        Assert.Equal("Assessor Number", info.AssessorLabel)
        Assert.Equal("Parcel", info.CustomLegalLabel1)
        ' The text "True" reads as a true flag.
        Assert.True(info.ShowCustomLegalLabel2)
        ' User 1 may view restricted documents.
        Assert.True(info.CanViewRestrictedDocuments)
    End Sub

    <Fact>
    Public Sub Menu_OnlyShortcutsTheUserMayUse()
        Dim clerkId As Integer
        Using context = _db.CreateContext()
            ' The new user is given no roles.
            Dim clerk As New UserEntity With {.UserName = "menuclerk", .Active = True}
            context.Users.Add(clerk)
            context.SaveChanges()
            clerkId = clerk.UserId
        End Using
        Dim adminItems = _service.GetAvailableMenuItems(1, "srv", "db")
        Assert.Contains(adminItems, Function(m) m.Description = "Restricted Documents")
        ' Workflow and eRecording are offered only where their modules are licensed.
        Assert.DoesNotContain(adminItems, Function(m) m.Description = "Workflow" OrElse m.Description = "eRecording")
        Dim clerkItems = _service.GetAvailableMenuItems(clerkId, "srv", "db")
        Assert.Contains(clerkItems, Function(m) m.Description = "Receipting")
        Assert.DoesNotContain(clerkItems, Function(m) m.Description = "Restricted Documents")
        ' An unknown description maps to MenuItemTypes.None instead of throwing.
        Assert.Equal(MenuItemTypes.Receipting, _service.GetMenuItemTypeFromDescription("Receipting"))
        Assert.Equal(MenuItemTypes.None, _service.GetMenuItemTypeFromDescription("Nothing"))
    End Sub

    <Fact>
    Public Sub Registrar_OnDate_AndSystemUser()
        Using context = _db.CreateContext()
            context.Registrars.Add(New Registrar With {.Name = "Ann Old", .StartDate = #1/1/2010#, .EndDate = #12/31/2019#})
            context.Registrars.Add(New Registrar With {.Name = "Bea New", .StartDate = #1/1/2020#})
            context.SaveChanges()
        End Using
        ' The registrar whose start and end dates enclose the date is returned.
        Assert.Equal("Ann Old", _service.GetRegistrarOnDate(#6/1/2015#))
        ' Nothing picks the registrar with no end date.
        Assert.Equal("Bea New", _service.GetRegistrarOnDate(Nothing))
        ' A date before every registrar gives an empty string.
        Assert.Equal(String.Empty, _service.GetRegistrarOnDate(#1/1/2000#))
        Assert.Equal(1, _service.GetSystemUserID())
    End Sub

    <Fact>
    Public Sub Licence_RefusedWithoutAValidKey()
        Assert.False(_service.IsLicensedFor("erecording", "srv", "db"))
        Using context = _db.CreateContext()
            ' A stored key that the service does not accept still does not license the module.
            context.Licenses.Add(New License With {.ModuleKey = "erecording", .LicenseKey = Convert.ToBase64String(New Byte(255) {})})
            context.SaveChanges()
        End Using
        Assert.False(_service.IsLicensedFor("erecording", "srv", "db"))
        ' With no override option stored, no override days remain.
        Assert.Equal(0, _service.GetOverrideDaysRemaining())
        ' An override date counts only when signed like a licence key: a plain or wrongly signed one is refused.
        For Each value In {"", "|" & Convert.ToBase64String(New Byte(255) {})}
            ' The date, written as yyyy-MM-dd and twenty years ahead, is followed by either
            ' nothing or "|" and a value the service does not accept.
            _service.SetOption(New OptionCriteria With {.OptionKey = "license_override_expires", .OptionValue = Today.AddYears(20).ToString("yyyy-MM-dd") & value})
            Assert.Equal(0, _service.GetOverrideDaysRemaining())
        Next
        ' A rejected override leaves the module unlicensed.
        Assert.False(_service.IsLicensedFor("erecording", "srv", "db"))
    End Sub
End Class
