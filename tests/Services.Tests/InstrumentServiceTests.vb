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

    Private Function _Save(instrument As InstrumentEntity, Optional groupIds As List(Of Integer) = Nothing) As InstrumentEntity
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument, .InstrumentGroupIds = groupIds}, True))
        Return instrument
    End Function

    Private Function _Save(code As String, name As String) As InstrumentEntity
        Return _Save(New InstrumentEntity With {.Code = code, .Name = name, .Active = True, .IsDocumentType = True})
    End Function

    ' Puts in a row that no job of this service writes; returns the value the query returns.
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
        Dim deed = _Save(New InstrumentEntity With {.Code = "DEED", .Name = "Warranty Deed"}, New List(Of Integer) From {groupId})
        Assert.Equal("Conveyances", _service.GetInstrumentEntity(deed.InstrumentId, True).InstrumentGroups.Single().Name)
        Assert.Equal(deed.InstrumentId, _service.GetInstrumentByName("warranty deed").InstrumentId)
        ' Refused: no name, a taken code, a code given twice in one list.
        Dim items = _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Code = "deed", .Name = " "}}, True)
        Assert.Equal({"Name", "Code"}, items.Select(Function(i) i.PropertyName))
        Dim list As New List(Of InstrumentListItem) From {New InstrumentListItem With {.InstrumentId = deed.InstrumentId, .Code = "WD", .Name = "Deed"}, New InstrumentListItem With {.Code = "wd", .Name = "B"}}
        Assert.Contains("more than one", _service.SaveInstrumentListItems(list, True).Single().Message)
        list.RemoveAt(1)
        Assert.Empty(_service.SaveInstrumentListItems(list, True))
        Assert.Equal("WD", _service.GetInstrumentEntity(deed.InstrumentId, False).Code)
        _Row($"INSERT INTO document_instruments (document_id, instrument_id) VALUES (7, {deed.InstrumentId}) RETURNING 0 AS ""Value""")
        Assert.Contains("used by 1 document", _service.DeleteInstrument(deed.InstrumentId).Single().Message)
        Dim count = _service.GetInstrumentCount()
        Assert.Empty(_service.DeleteInstrument(_Save("LIEN", "Lien").InstrumentId))
        Assert.Equal(count, _service.GetInstrumentCount())
        _service.TruncateInstrumentsTable()
        Assert.Equal(0, _service.GetInstrumentCount())
    End Sub

    <Fact>
    Public Sub Rules()
        Assert.Equal((True, False), (_service.IsInstrumentCodeValid("UCC-1"), _service.IsInstrumentCodeValid("TOO-LONG-CODE")))
        Dim plat = _Save(New InstrumentEntity With {.Code = "PLAT", .Name = "Easement", .UseAutoBook = True})
        _Save("EAS", "easement")
        Assert.Equal((False, True), (_service.IsInstrumentDocumentType(plat.InstrumentId), _service.DoesInstrumentUseAutoBook(plat.InstrumentId)))
        Assert.Contains("Easement", _service.GetDuplicatedInstrumentNames())
    End Sub

    <Fact>
    Public Sub ListAndChoose()
        Dim tax = _Save("TAXL", "Tax Lien")
        _Save(New InstrumentEntity With {.Code = "OLDL", .Name = "Old Lien"})
        Assert.Equal({"Tax Lien"}, _service.GetInstrumentsForSelection(New InstrumentCriteria).Select(Function(i) i.Display).Where(Function(n) n.EndsWith("Lien")))
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "instrument_grid_view_settings", .OptionValue = "cols=3", .UserId = 1})
        Dim info = _service.GetInstrumentListInitializationInfo(New InstrumentCriteria With {.UserId = 1}, "srv", "db")
        Assert.Equal(("All Instruments", "cols=3"), (info.InstrumentGroupSelections(0).Display, info.GridViewSettings))
        Assert.Contains(info.Instruments, Function(i) i.Name = "Old Lien")
        Dim reportId = _Row($"INSERT INTO report_definitions (name, report_type) VALUES ('CPL Renewal', {CInt(ReportTypes.CPLRenewalForms)}) RETURNING report_definition_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(tax.InstrumentId, ReportTypes.CPLRenewalForms, reportId)
        Dim options = _service.GetInstrumentOptionsInitializationInfo(tax.InstrumentId, "srv", "db")
        Assert.Equal((reportId, "Book"), (options.SelectedCPLRenewalFormat, options.BookLabel))
    End Sub

    <Fact>
    Public Sub ImportInstruments_AddsGoodLines_ReportsRefusedOnes()
        _Save("JUDG", "Judgment")
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"Code,Name", "NOTC, Notice", "", "JUDG,Judgment Again", "bad code,Bad"})
        Dim result = _service.ImportInstruments(file)
        IO.File.Delete(file)
        Assert.Equal({"Notice"}, result.AddedInstruments)
        Assert.Equal(2, result.RefusedInstruments.Count)
        Assert.StartsWith("Line 4: The code JUDG is taken", result.RefusedInstruments(0))
    End Sub

    <Fact>
    Public Sub FeesPerDepartment()
        Dim deed = _Save("FDEED", "Fee Deed")
        _Row($"INSERT INTO fee_items (fee_structure_id, description) VALUES (41, 'First page') RETURNING 0 AS ""Value""")
        Assert.False(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, 3))
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed.InstrumentId, 41)
        Assert.True(_service.DoesInstrumentHaveFeeItemsForDepartment(deed.InstrumentId, 3))
        Assert.Equal("First page", _service.GetFeeItemsForDepartmentAndInstrument(deed.InstrumentId, 3).Single().Description)
        Assert.Equal(deed.InstrumentId, _service.GetFeeStructureDepartmentInstruments(41, 3).Single().InstrumentId)
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed.InstrumentId, 42)
        Assert.Empty(_service.GetFeeStructureDepartmentInstruments(41, 3))
    End Sub

    <Fact>
    Public Sub ReportForms()
        Dim br = _Save("BREG", "Business Registration")
        Dim forms = ReportTypes.BusinessRegistrationForms
        Dim definitionId = _Row($"INSERT INTO report_definitions (name) VALUES ('Renewal') RETURNING report_definition_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, 12)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, definitionId)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, ReportTypes.CPLRenewalForms, 13)
        Assert.Equal(definitionId, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(br.InstrumentId, forms))
        Assert.Equal("Renewal", _service.GetReportDefinitionsForInstrumentType(br.InstrumentId).Single().Name)
        Assert.Equal(13, _service.GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {br.InstrumentId}, ReportTypes.CPLRenewalForms).Single().ReportDefinitionId)
        _service.UpdateInstrumentTypeReportDefinition(br.InstrumentId, forms, Nothing)
        Assert.Equal(13, _service.GetInstrumentFormsForInstrumentType(br.InstrumentId).Single().ReportDefinitionId)
    End Sub

    <Fact>
    Public Sub WhatUsesAnInstrument()
        Dim survey = _Save(New InstrumentEntity With {.Code = "SURV", .Name = "Survey", .BookTypeId = 8, .CustomFieldGroupId = 9})
        _Save("NOBOOK", "No Book")
        Assert.Equal({survey.InstrumentId}, _service.GetInstrumentIDsAssciatedToBookType(8))
        Assert.Equal(8, _service.GetBookTypeAssociatedInstrumentsList().Single().AssociatedId)
        Assert.Equal("Survey", _service.GetCustomFieldGroupAssociatedInstrumentsList().Single().InstrumentName)
    End Sub
End Class
