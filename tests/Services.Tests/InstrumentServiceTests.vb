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

    Private Function _Save(code As String, name As String, ParamArray groupIds As Integer()) As InstrumentEntity
        Dim instrument = New InstrumentEntity With {.Code = code, .Name = name, .Active = name <> "Old", .IsDocumentType = True}
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument, .InstrumentGroupIds = groupIds.ToList()}, True))
        Return instrument
    End Function

    ''' <summary>Puts in a row that no job of this service writes; returns its id.</summary>
    Private Function _Row(sql As FormattableString) As Integer
        Using context = _db.CreateContext()
            Return context.Database.SqlQuery(Of Integer)(sql).AsEnumerable().First()
        End Using
    End Function

    <Fact>
    Public Sub KeepInstruments()
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "default_fees_tab", .OptionValue = "1"})
        Assert.True(_service.GetNewInstrumentWithDefaults().ShowFeeTab)
        Dim groupId = _Row($"INSERT INTO instrument_groups (name) VALUES ('Conveyances') RETURNING instrument_group_id AS ""Value""")
        Dim deed = _Save("DEED", "Warranty Deed", groupId)
        Assert.Equal("Conveyances", _service.GetInstrumentEntity(deed.InstrumentId, True).InstrumentGroups.Single().Name)
        deed.Name = "Quit Claim Deed"
        _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = deed}, True)
        Assert.Equal(deed.InstrumentId, _service.GetInstrumentByName("quit claim deed").InstrumentId)
        Assert.Single(_service.GetInstrumentEntity(deed.InstrumentId, True).InstrumentGroups)
        Dim item = _service.GetInstrumentListing(New InstrumentCriteria).Single(Function(i) i.InstrumentId = deed.InstrumentId)
        item.Code = "QCD"
        Assert.Empty(_service.SaveInstrumentListItems(New List(Of InstrumentListItem) From {item, New InstrumentListItem With {.Code = "LIEN", .Name = "Lien"}}, True))
        Assert.Equal("QCD", _service.GetInstrumentEntity(deed.InstrumentId, False).Code)
        Dim count = _service.GetInstrumentCount()
        Assert.Empty(_service.DeleteInstrument(deed.InstrumentId))
        Assert.Equal(count - 1, _service.GetInstrumentCount())
        _service.TruncateInstrumentsTable()
        Assert.Equal(0, _service.GetInstrumentCount())
    End Sub

    <Fact>
    Public Sub Saves_RefuseBadInputAndSaveNothing_DeleteRefusedWhileInUse()
        Dim mortgage = _Save("MTG", "Mortgage")
        Dim count = _service.GetInstrumentCount()
        Dim items = _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Code = "mtg", .Name = " "}}, True)
        Assert.Equal({"Name", "Code"}, items.Select(Function(i) i.PropertyName))
        Assert.Contains("taken", items(1).Message)
        Dim twice = _service.SaveInstrumentListItems(New List(Of InstrumentListItem) From {
            New InstrumentListItem With {.Code = "AFF", .Name = "Affidavit"}, New InstrumentListItem With {.Code = "aff", .Name = "Affidavit 2"}}, True)
        Assert.Contains("more than one", twice.Single().Message)
        Assert.Equal(count, _service.GetInstrumentCount())
        _Row($"INSERT INTO document_instruments (document_id, instrument_id) VALUES (7, {mortgage.InstrumentId}) RETURNING 0 AS ""Value""")
        Assert.Contains("used by 1 document", _service.DeleteInstrument(mortgage.InstrumentId).Single().Message)
    End Sub

    <Fact>
    Public Sub Rules()
        Assert.True(_service.IsInstrumentCodeValid("UCC-1"))
        Assert.False(_service.IsInstrumentCodeValid("TOO-LONG-CODE"))
        Dim plat As New InstrumentEntity With {.Code = "PLAT", .Name = "Plat", .UseAutoBook = True}
        _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = plat}, True)
        Dim easement = _Save("EAS", "Easement")
        _Save("EAS2", "easement")
        Assert.Equal((False, True), (_service.IsInstrumentDocumentType(plat.InstrumentId), _service.IsInstrumentDocumentType(easement.InstrumentId)))
        Assert.Equal((True, False), (_service.DoesInstrumentUseAutoBook(plat.InstrumentId), _service.DoesInstrumentUseAutoBook(easement.InstrumentId)))
        Assert.Contains("Easement", _service.GetDuplicatedInstrumentNames())
    End Sub

    <Fact>
    Public Sub ListAndChoose()
        Dim groupId = _Row($"INSERT INTO instrument_groups (name) VALUES ('Liens') RETURNING instrument_group_id AS ""Value""")
        Dim tax = _Save("TAXL", "Tax Lien", groupId)
        Dim old = _Save("OLDL", "Old", groupId)
        Assert.Equal({old.InstrumentId, tax.InstrumentId}, _service.GetInstrumentListing(New InstrumentCriteria With {.InstrumentGroupId = groupId}).Select(Function(i) i.InstrumentId))
        Dim selection = _service.GetInstrumentsForSelection(New InstrumentCriteria With {.InstrumentGroupId = groupId, .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "-"})
        Assert.Equal({"-", "Tax Lien"}, selection.Select(Function(i) i.Display))

        _Row($"INSERT INTO workflow_schemas (name, workflow_task_type) VALUES ('Recording', 1), ('Vendor', 2) RETURNING 0 AS ""Value""")
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        For Each pair In {("instrumen_grid_size_height", "600"), ("instrumen_grid_size_width", "800"), ("instrument_grid_view_settings", "cols=3")}
            utilities.SetOption(New OptionCriteria With {.OptionKey = pair.Item1, .OptionValue = pair.Item2, .UserId = 1})
        Next
        Dim info = _service.GetInstrumentListInitializationInfo(New InstrumentCriteria With {.UserId = 1, .InstrumentGroupId = groupId}, "srv", "db")
        Assert.Equal((2, "All Instruments"), (info.OriginalInstruments.Count, info.InstrumentGroupSelections(0).Display))
        Assert.Equal({"", "Recording"}, info.WorkflowSchemaComboBoxItems.Select(Function(i) i.Display))
        Assert.Equal({"Vendor"}, info.ERecordingSchemaComboBoxItems.Select(Function(i) i.Display))
        Assert.Equal((600, 800, "cols=3"), (info.FormHeight, info.FormWidth, info.GridViewSettings))

        Dim reportId = _Row($"INSERT INTO report_definitions (name, report_type) VALUES ('CPL Renewal', {CInt(ReportTypes.CPLRenewalForms)}) RETURNING report_definition_id AS ""Value""")
        Dim departmentId = _Row($"INSERT INTO departments (name) VALUES ('Recording') RETURNING department_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(tax.InstrumentId, ReportTypes.CPLRenewalForms, reportId)
        _service.UpdateDepartmentInstrumentFeeStructureId(departmentId, tax.InstrumentId, 5)
        Dim options = _service.GetInstrumentOptionsInitializationInfo(tax.InstrumentId, "srv", "db")
        Assert.Equal((reportId, "CPL Renewal"), (options.SelectedCPLRenewalFormat, options.CPLRenewalFormatOptions.Single().Display))
        Assert.Equal(5, options.DepartmentGridData.Single(Function(d) d.DepartmentName = "Recording").FeeStructureId)
        Assert.Equal(("Book", 0), (options.BookLabel, options.FeeStructuresComboboxItems(0).Value))
    End Sub

    <Fact>
    Public Sub ImportInstruments_AddsGoodLines_ReportsRefusedOnes()
        _Save("JUDG", "Judgment")
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"Code,Name", "NOTC, Notice", "", "JUDG,Judgment Again", "bad code,Bad", "POA,Power of Attorney, General", "NOTC,Notice Twice"})
        Dim result = _service.ImportInstruments(file)
        IO.File.Delete(file)
        Assert.Equal({"Notice", "Power of Attorney, General"}, result.AddedInstruments)
        Assert.Equal(3, result.RefusedInstruments.Count)
        Assert.StartsWith("Line 4: The code JUDG is taken", result.RefusedInstruments(0))
    End Sub

    <Fact>
    Public Sub FeesPerDepartment()
        Dim deed = _Save("FDEED", "Fee Deed")
        _Row($"INSERT INTO fee_items (fee_structure_id, description) VALUES (41, 'First page'), (41, 'Each page after') RETURNING 0 AS ""Value""")
        Assert.False(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, 3))
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed.InstrumentId, 41)
        Assert.True(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, 3))
        Assert.Equal({"First page", "Each page after"}, _service.GetFeeItemsForDepartmentAndInstrument(deed.InstrumentId, 3).Select(Function(f) f.Description))
        Assert.Equal(deed.InstrumentId, _service.GetFeeStructureDepartmentInstruments(41, 3).Single().InstrumentId)
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed.InstrumentId, 42)
        Assert.Empty(_service.GetFeeStructureDepartmentInstruments(41, 3))
    End Sub

    <Fact>
    Public Sub ReportForms()
        Dim br = _Save("BREG", "Business Registration")
        Dim other = _Save("BREG2", "Business Renewal")
        Dim forms = ReportTypes.BusinessRegistrationForms
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, 11)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, 12)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.BusinessRegistrationRenewalForms, 13)
        _service.UpdateInstrumentTypeReportDefinition(other.InstrumentId, forms, 11)
        Assert.Equal(12, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(br.InstrumentId, forms))
        Assert.Equal(2, _service.GetInstrumentFormsForInstrumentType(br.InstrumentId).Count)
        Assert.Equal({12, 11}, _service.GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {br.InstrumentId, other.InstrumentId}, forms).Select(Function(f) f.ReportDefinitionId))
        Dim definitionId = _Row($"INSERT INTO report_definitions (name) VALUES ('Renewal') RETURNING report_definition_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, definitionId)
        Assert.Equal("Renewal", _service.GetReportDefinitionsForInstrumentType(br.InstrumentId).Single().Name)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, Nothing)
        Assert.Equal(0, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(br.InstrumentId, forms))
    End Sub

    <Fact>
    Public Sub WhatUsesAnInstrument()
        Dim survey As New InstrumentEntity With {.Code = "SURV", .Name = "Survey", .BookTypeId = 8, .CustomFieldGroupId = 9}
        _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = survey}, True)
        _Save("NOBOOK", "No Book")
        Assert.Equal({survey.InstrumentId}, _service.GetInstrumentIDsAssciatedToBookType(8))
        Assert.Equal(8, _service.GetBookTypeAssociatedInstrumentsList().Single().AssociatedId)
        Assert.Equal("Survey", _service.GetCustomFieldGroupAssociatedInstrumentsList().Single().InstrumentName)
    End Sub
End Class
