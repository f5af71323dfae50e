Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class InstrumentServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As InstrumentService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New InstrumentService(db.ConnectionString)
    End Sub

    Private Function _Save(code As String, name As String, Optional groupIds As List(Of Integer) = Nothing) As InstrumentEntity
        Dim instrument = New InstrumentEntity With {.Code = code, .Name = name, .Active = True, .IsDocumentType = True}
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument, .InstrumentGroupIds = groupIds}, True))
        Return instrument
    End Function

    Private Function _Insert(sql As FormattableString) As Integer
        Using context = _db.CreateContext()
            Return context.Database.SqlQuery(Of Integer)(sql).AsEnumerable().Single()
        End Using
    End Function

    Private Function _AddGroup(name As String) As Integer
        Using context = _db.CreateContext()
            Dim group As New InstrumentGroupEntity With {.Name = name}
            context.InstrumentGroups.Add(group)
            context.SaveChanges()
            Return group.InstrumentGroupId
        End Using
    End Function

    <Fact>
    Public Sub KeepInstruments_SaveReadRenameDeleteCountTruncate()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "default_fees_tab", .OptionValue = "1"})
        Dim fresh = _service.GetNewInstrumentWithDefaults()
        Assert.True(fresh.Active AndAlso fresh.IsDocumentType AndAlso fresh.ShowFeeTab)
        Assert.False(fresh.ShowNotesTab)

        Dim groupId = _AddGroup("Conveyances")
        Dim deed = _Save("DEED", "Warranty Deed", New List(Of Integer) From {groupId})
        Assert.True(deed.InstrumentId > 0)
        Assert.Equal("Conveyances", _service.GetInstrumentEntity(deed.InstrumentId, True).InstrumentGroups.Single().Name)
        Assert.Empty(_service.GetInstrumentEntity(deed.InstrumentId, False).InstrumentGroups)
        deed.Name = "Quit Claim Deed"
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = deed}, True))
        Assert.Equal(deed.InstrumentId, _service.GetInstrumentByName("quit claim deed").InstrumentId)
        Assert.Single(_service.GetInstrumentEntity(deed.InstrumentId, True).InstrumentGroups)
        Assert.Null(_service.GetInstrumentByName("No Such Instrument"))

        Dim listItems = _service.GetInstrumentListing(New InstrumentCriteria)
        Dim item = listItems.Single(Function(i) i.InstrumentId = deed.InstrumentId)
        item.Code = "QCD"
        Assert.Empty(_service.SaveInstrumentListItems(New List(Of InstrumentListItem) From {item, New InstrumentListItem With {.Code = "LIEN", .Name = "Lien", .Active = True}}, True))
        Assert.Equal("QCD", _service.GetInstrumentEntity(deed.InstrumentId, False).Code)
        Assert.NotNull(_service.GetInstrumentByName("Lien"))

        Dim count = _service.GetInstrumentCount()
        Assert.Empty(_service.DeleteInstrument(deed.InstrumentId))
        Assert.Null(_service.GetInstrumentEntity(deed.InstrumentId, False))
        Assert.Equal(count - 1, _service.GetInstrumentCount())
        _service.TruncateInstrumentsTable()
        Assert.Equal(0, _service.GetInstrumentCount())
    End Sub

    <Fact>
    Public Sub SaveInstrument_RefusesBadInput_AndSavesNothing()
        _Save("MTG", "Mortgage")
        Dim count = _service.GetInstrumentCount()
        Dim items = _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Code = "mtg", .Name = " ", .UseAutoBook = True}}, True)
        Assert.Equal({"Name", "Code", "BookTypeId"}, items.Select(Function(i) i.PropertyName))
        Assert.Contains("taken", items(1).Message)
        Assert.Equal("Code", _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Code = "BAD CODE", .Name = "X"}}, True).Single().PropertyName)
        Dim twice = _service.SaveInstrumentListItems(New List(Of InstrumentListItem) From {
            New InstrumentListItem With {.Code = "AFF", .Name = "Affidavit"}, New InstrumentListItem With {.Code = "aff", .Name = "Affidavit 2"}}, True)
        Assert.Contains("more than one", twice.Single().Message)
        Assert.Equal(count, _service.GetInstrumentCount())
    End Sub

    <Fact>
    Public Sub DeleteInstrument_RefusedWhileDocumentsUseIt()
        Dim release = _Save("REL", "Release")
        _Insert($"INSERT INTO document_instruments (document_id, instrument_id) VALUES (7, {release.InstrumentId}) RETURNING document_instrument_id AS ""Value""")
        Assert.Contains("used by 1 document", _service.DeleteInstrument(release.InstrumentId).Single().Message)
        Assert.NotNull(_service.GetInstrumentEntity(release.InstrumentId, False))
    End Sub

    <Fact>
    Public Sub Rules_CodeDocumentTypeAutoBookDuplicates()
        Assert.True(_service.IsInstrumentCodeValid("UCC-1"))
        Assert.False(_service.IsInstrumentCodeValid("TOO-LONG-CODE"))
        Assert.False(_service.IsInstrumentCodeValid(""))
        Dim bookTypeId = _Insert($"INSERT INTO book_types (name) VALUES ('Official Records') RETURNING book_type_id AS ""Value""")
        Dim plat As New InstrumentEntity With {.Code = "PLAT", .Name = "Plat", .IsDocumentType = False, .UseAutoBook = True, .BookTypeId = bookTypeId}
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = plat}, True))
        Dim easement = _Save("EAS", "Easement")
        _Save("EAS2", "easement")
        Assert.False(_service.IsInstrumentDocumentType(plat.InstrumentId))
        Assert.True(_service.IsInstrumentDocumentType(easement.InstrumentId))
        Assert.True(_service.DoesInstrumentUseAutoBook(plat.InstrumentId))
        Assert.False(_service.DoesInstrumentUseAutoBook(easement.InstrumentId))
        Assert.Contains("Easement", _service.GetDuplicatedInstrumentNames())
        Assert.DoesNotContain("Plat", _service.GetDuplicatedInstrumentNames())
    End Sub

    <Fact>
    Public Sub ListAndChoose_ByGroup_WithLeadingItems_AndScreenInfo()
        Dim groupId = _AddGroup("Liens")
        Dim tax = _Save("TAXL", "Tax Lien", New List(Of Integer) From {groupId})
        Dim old = New InstrumentEntity With {.Code = "OLDL", .Name = "Old Lien", .Active = False}
        _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = old, .InstrumentGroupIds = New List(Of Integer) From {groupId}}, True)

        Assert.Equal({old.InstrumentId, tax.InstrumentId}, _service.GetInstrumentListing(New InstrumentCriteria With {.InstrumentGroupId = groupId}).Select(Function(i) i.InstrumentId))
        Dim selection = _service.GetInstrumentsForSelection(New InstrumentCriteria With {.InstrumentGroupId = groupId, .ActiveOnly = True, .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(none)"})
        Assert.Equal({"(none)", "Tax Lien"}, selection.Select(Function(i) i.Display))
        Dim groups = _service.GetInstrumentGroupComboBoxItems(New InstrumentGroupCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "All Instruments"})
        Assert.Equal("All Instruments", groups(0).Display)
        Assert.Contains(groups, Function(g) g.Value = groupId)

        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO workflow_schemas (name, workflow_task_type) VALUES ('Recording', 1), ('Vendor Intake', 2)")
        End Using
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "instrumen_grid_size_height", .OptionValue = "600", .UserId = 1})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "instrumen_grid_size_width", .OptionValue = "800", .UserId = 1})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "instrument_grid_view_settings", .OptionValue = "cols=3", .UserId = 1})
        Dim info = _service.GetInstrumentListInitializationInfo(New InstrumentCriteria With {.UserId = 1, .InstrumentGroupId = groupId}, "srv", "db")
        Assert.Equal(2, info.Instruments.Count)
        Assert.NotSame(info.Instruments, info.OriginalInstruments)
        Assert.Equal({"", "Recording"}, info.WorkflowSchemaComboBoxItems.Select(Function(i) i.Display))
        Assert.Equal({"Vendor Intake"}, info.ERecordingSchemaComboBoxItems.Select(Function(i) i.Display))
        Assert.Equal(0, info.BookTypeComboBoxItems(0).Value)
        Assert.Equal(0, info.CustomFieldGroupComboBoxItems(0).Value)
        Assert.Equal((600, 800, 0), (info.FormHeight, info.FormWidth, info.FormXCoordinate))
        Assert.Equal("cols=3", info.GridViewSettings)
        ' No licence key is stored, so every module reads as unlicensed.
        Assert.False(info.IsLicensedForWorkflow OrElse info.IsLicensedForeRecording OrElse info.IsLicensedForExtendedFields)
    End Sub

    <Fact>
    Public Sub InstrumentOptionsInfo_GathersFormsDepartmentsAndLabels()
        Dim cpl = _Save("CPL", "Pistol Licence")
        Dim reportId = _Insert($"INSERT INTO report_definitions (name, report_type) VALUES ('CPL Renewal', {CInt(ReportTypes.CPLRenewalForms)}) RETURNING report_definition_id AS ""Value""")
        Dim departmentId = _Insert($"INSERT INTO departments (name) VALUES ('Recording') RETURNING department_id AS ""Value""")
        Dim feeStructureId = _Insert($"INSERT INTO fee_structures (name) VALUES ('Standard') RETURNING fee_structure_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(cpl.InstrumentId, ReportTypes.CPLRenewalForms, reportId)
        _service.UpdateDepartmentInstrumentFeeStructureId(departmentId, cpl.InstrumentId, feeStructureId)
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "uppercase_instrumenttype", .OptionValue = "True"})

        Dim info = _service.GetInstrumentOptionsInitializationInfo(cpl.InstrumentId, "srv", "db")
        Assert.Equal(reportId, info.SelectedCPLRenewalFormat)
        Assert.Equal("CPL Renewal", info.CPLRenewalFormatOptions.Single().Display)
        Assert.Empty(info.BusinessRegistrationFormFormatOptions)
        Assert.Equal(0, info.SelectedBusinessRegistrationFormFormat)
        Dim row = info.DepartmentGridData.Single(Function(d) d.DepartmentId = departmentId)
        Assert.Equal(("Recording", feeStructureId), (row.DepartmentName, row.FeeStructureId))
        Assert.Contains(info.FeeStructuresComboboxItems, Function(f) f.Display = "Standard")
        Assert.Equal("Book", info.BookLabel)
        Assert.True(info.ConvertToUpper)
        Assert.False(info.IsLicensedForBusinessRegistrations)
    End Sub

    <Fact>
    Public Sub ImportInstruments_AddsGoodLines_ReportsRefusedOnes()
        _Save("JUDG", "Judgment")
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"Code,Name", "NOTC, Notice", "", "JUDG,Judgment Again", "bad code,Bad", """POA"",""Power of Attorney, General""", "NOTC,Notice Twice", "NONAME,"})
        Dim result = _service.ImportInstruments(file)
        IO.File.Delete(file)
        Assert.Equal({"Notice", "Power of Attorney, General"}, result.AddedInstruments)
        Assert.Equal(4, result.RefusedInstruments.Count)
        Assert.StartsWith("Line 4:", result.RefusedInstruments(0))
        Assert.Contains("taken", result.RefusedInstruments(2))
        Assert.Equal("NOTC", _service.GetInstrumentByName("Notice").Code)
    End Sub

    <Fact>
    Public Sub FeesPerDepartment_FollowTheAssignedFeeStructure()
        Dim deed = _Save("FDEED", "Fee Deed")
        Dim departmentId = _Insert($"INSERT INTO departments (name) VALUES ('Vitals') RETURNING department_id AS ""Value""")
        Dim standard = _Insert($"INSERT INTO fee_structures (name) VALUES ('Deeds') RETURNING fee_structure_id AS ""Value""")
        Dim reduced = _Insert($"INSERT INTO fee_structures (name) VALUES ('Reduced') RETURNING fee_structure_id AS ""Value""")
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO fee_items (fee_structure_id, description, amount) VALUES ({standard}, 'First page', 10.00), ({standard}, 'Each extra page', 2.50)")
        End Using
        Assert.False(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, departmentId))

        _service.UpdateDepartmentInstrumentFeeStructureId(departmentId, deed.InstrumentId, standard)
        Assert.True(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, departmentId))
        Assert.Equal({10D, 2.5D}, _service.GetFeeItemsForDepartmentAndInstrument(deed.InstrumentId, departmentId).Select(Function(f) f.Amount))
        Assert.Equal("Fee Deed", _service.GetFeeStructureDepartmentInstruments(standard, departmentId).Single().InstrumentName)

        _service.UpdateDepartmentInstrumentFeeStructureId(departmentId, deed.InstrumentId, reduced)
        Assert.Empty(_service.GetFeeStructureDepartmentInstruments(standard, departmentId))
        Assert.Empty(_service.GetFeeItemsForDepartmentAndInstrument(deed.InstrumentId, departmentId))
    End Sub

    <Fact>
    Public Sub ReportForms_LinkReplaceAndUnlink()
        Dim br = _Save("BREG", "Business Registration")
        Dim other = _Save("BREG2", "Business Renewal")
        Dim formA = _Insert($"INSERT INTO report_definitions (name, report_type) VALUES ('Registration A', {CInt(ReportTypes.BusinessRegistrationForms)}) RETURNING report_definition_id AS ""Value""")
        Dim formB = _Insert($"INSERT INTO report_definitions (name, report_type) VALUES ('Registration B', {CInt(ReportTypes.BusinessRegistrationForms)}) RETURNING report_definition_id AS ""Value""")
        Dim renewal = _Insert($"INSERT INTO report_definitions (name, report_type) VALUES ('Renewal', {CInt(ReportTypes.BusinessRegistrationRenewalForms)}) RETURNING report_definition_id AS ""Value""")

        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.BusinessRegistrationForms, formA)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.BusinessRegistrationForms, formB)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.BusinessRegistrationRenewalForms, renewal)
        _service.UpdateInstrumentTypeReportDefinition(other.InstrumentId, ReportTypes.BusinessRegistrationForms, formA)
        Assert.Equal(formB, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(br.InstrumentId, ReportTypes.BusinessRegistrationForms))
        Assert.Equal({"Renewal", "Registration B"}.OrderBy(Function(n) n), _service.GetReportDefinitionsForInstrumentType(br.InstrumentId).Select(Function(r) r.Name).OrderBy(Function(n) n))
        Assert.Equal(2, _service.GetInstrumentFormsForInstrumentType(br.InstrumentId).Count)
        Dim forms = _service.GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {br.InstrumentId, other.InstrumentId}, ReportTypes.BusinessRegistrationForms)
        Assert.Equal({formB, formA}, forms.Select(Function(f) f.ReportDefinitionId))

        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.BusinessRegistrationForms, Nothing)
        Assert.Equal(0, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(br.InstrumentId, ReportTypes.BusinessRegistrationForms))
    End Sub

    <Fact>
    Public Sub WhatUsesAnInstrument_BookTypesAndCustomFieldGroups()
        Dim bookTypeId = _Insert($"INSERT INTO book_types (name) VALUES ('Plats') RETURNING book_type_id AS ""Value""")
        Dim groupId = _Insert($"INSERT INTO custom_field_groups (name) VALUES ('Vehicle') RETURNING custom_field_group_id AS ""Value""")
        Dim survey As New InstrumentEntity With {.Code = "SURV", .Name = "Survey", .BookTypeId = bookTypeId, .CustomFieldGroupId = groupId}
        _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = survey}, True)
        _Save("NOBOOK", "No Book")

        Assert.Equal({survey.InstrumentId}, _service.GetInstrumentIDsAssciatedToBookType(bookTypeId))
        Dim byBook = _service.GetBookTypeAssociatedInstrumentsList().Single(Function(a) a.InstrumentId = survey.InstrumentId)
        Assert.Equal(("Plats", bookTypeId), (byBook.AssociatedName, byBook.AssociatedId))
        Dim byGroup = _service.GetCustomFieldGroupAssociatedInstrumentsList().Single(Function(a) a.InstrumentId = survey.InstrumentId)
        Assert.Equal("Vehicle", byGroup.AssociatedName)
        Assert.DoesNotContain(_service.GetBookTypeAssociatedInstrumentsList(), Function(a) a.InstrumentName = "No Book")
    End Sub
End Class
