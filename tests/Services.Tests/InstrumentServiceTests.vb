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

    Private Function _Save(instrument As InstrumentEntity) As Integer
        ' Fails the test on any validation message; the save fills InstrumentId.
        Assert.Empty(_service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument}, True))
        Return instrument.InstrumentId
    End Function

    Private Function _Save(code As String, name As String) As Integer
        Return _Save(New InstrumentEntity With {.Code = code, .Name = name, .Active = True})
    End Function

    ' Puts in rows that no job of this service writes.
    Private Function _Row(sql As FormattableString) As Integer
        Using context = _db.CreateContext()
            ' EF Core's SqlQuery for a scalar type reads the column aliased "Value"; statements
            ' whose id is not needed return 0.
            Return context.Database.SqlQuery(Of Integer)(sql).AsEnumerable().First()
        End Using
    End Function

    <Fact>
    Public Sub KeepInstruments()
        Assert.True(_service.GetNewInstrumentWithDefaults().Active)
        Dim deed = _Save("DEED", "Warranty Deed")
        ' Loaded without related data; the group is added by id only.
        Dim saved = _service.GetInstrumentEntity(deed, False)
        saved.InstrumentGroups.Add(New InstrumentGroupEntity With {.InstrumentGroupId = _Row($"INSERT INTO instrument_groups (name) VALUES ('Deeds') RETURNING instrument_group_id AS ""Value""")})
        _Save(saved)
        ' With True, the groups come back with their names.
        Assert.Equal("Deeds", _service.GetInstrumentEntity(deed, True).InstrumentGroups.Single().Name)
        ' The name lookup ignores case.
        Assert.Equal(deed, _service.GetInstrumentByName("warranty deed").InstrumentId)
        ' An instrument with only code "deed" is refused on Name and on Code, in that order.
        Assert.Equal({"Name", "Code"}, _service.SaveInstrument(New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Code = "deed"}}, True).Select(Function(i) i.PropertyName))
        Dim list As New List(Of InstrumentListItem) From {New InstrumentListItem With {.InstrumentId = deed, .Code = "WD", .Name = "Deed"}, New InstrumentListItem With {.Code = "wd", .Name = "B"}}
        ' "WD" and "wd" clash, so the list is refused with one message.
        Assert.Contains("more than one", _service.SaveInstrumentListItems(list, True).Single().Message)
        ' The first item alone saves, changing the stored code of deed to "WD".
        Assert.Empty(_service.SaveInstrumentListItems(list.Take(1).ToList(), True))
        Assert.Equal("WD", _service.GetInstrumentEntity(deed, False).Code)
        _Row($"INSERT INTO document_instruments (document_id, instrument_id) VALUES (7, {deed}) RETURNING 0 AS ""Value""")
        ' A document_instruments row for deed blocks the delete, and the message gives the count.
        Assert.Contains("used by 1 document", _service.DeleteInstrument(deed).Single().Message)
        Dim count = _service.GetInstrumentCount()
        Assert.Empty(_service.DeleteInstrument(_Save("LIEN", "Lien")))
        ' Saving and then deleting LIEN leaves the count where it was.
        Assert.Equal(count, _service.GetInstrumentCount())
        _service.TruncateInstrumentsTable()
        Assert.Equal(0, _service.GetInstrumentCount())
    End Sub

    <Fact>
    Public Sub Rules()
        Assert.True(_service.IsInstrumentCodeValid("UCC-1"))
        ' PLAT is named "Easement" and uses auto book.
        Dim plat = _Save(New InstrumentEntity With {.Code = "PLAT", .Name = "Easement", .UseAutoBook = True})
        _Save("EAS", "easement")
        Assert.Equal((False, True), (_service.IsInstrumentDocumentType(plat), _service.DoesInstrumentUseAutoBook(plat)))
        ' "Easement" and "easement" count as the same name.
        Assert.Contains("Easement", _service.GetDuplicatedInstrumentNames())
    End Sub

    <Fact>
    Public Sub ListAndChoose()
        Dim tax = _Save("TAXL", "Tax Lien")
        ' Active is not set, so Old Lien is saved inactive.
        _Save(New InstrumentEntity With {.Code = "OLDL", .Name = "Old Lien"})
        ' Default selection criteria leave the inactive Old Lien out.
        Assert.Equal({"Tax Lien"}, _service.GetInstrumentsForSelection(New InstrumentCriteria).Select(Function(i) i.Display).Where(Function(n) n.EndsWith("Lien")))
        Dim info = _service.GetInstrumentListInitializationInfo(New InstrumentCriteria With {.UserId = 1}, "srv", "db")
        Assert.Equal("All Instruments", info.InstrumentGroupSelections(0).Display)
        ' The list screen data includes inactive instruments.
        Assert.Contains(info.Instruments, Function(i) i.Name = "Old Lien")
        Assert.Equal("Book", _service.GetInstrumentOptionsInitializationInfo(tax, "srv", "db").BookLabel)
    End Sub

    <Fact>
    Public Sub ImportInstruments_AddsGoodLines_ReportsRefusedOnes()
        Dim file As String = IO.Path.GetTempFileName()
        ' The header, an entry with a space after the comma, a blank line, then a code containing
        ' a space.
        IO.File.WriteAllLines(file, {"Code,Name", "NOTC, Notice", "", "bad code,Bad"})
        Dim result = _service.ImportInstruments(file)
        IO.File.Delete(file)
        ' The space before "Notice" is trimmed and the blank line adds nothing.
        Assert.Equal({"Notice"}, result.AddedInstruments)
        Assert.StartsWith("Line 4: ""bad code"" is not a code", result.RefusedInstruments.Single())
    End Sub

    <Fact>
    Public Sub FeesPerDepartment()
        Dim deed = _Save("FDEED", "Fee Deed")
        ' Structure 41 gets one fee item.
        _Row($"INSERT INTO fee_items (fee_structure_id, description) VALUES (41, 'First page') RETURNING 0 AS ""Value""")
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed, 41)
        Assert.True(_service.DoesInstrumentHaveFeeItemsForDepartment(deed, 3))
        Assert.Equal("First page", _service.GetFeeItemsForDepartmentAndInstrument(deed, 3).Single().Description)
        Assert.Equal(deed, _service.GetFeeStructureDepartmentInstruments(41, 3).Single().InstrumentId)
        _service.UpdateDepartmentInstrumentFeeStructureId(3, deed, 42)
        ' Structure 42 has no items, so after the switch department 3 finds none for deed.
        Assert.False(_service.DoesInstrumentHaveFeeItemsForDepartment(deed, 3))
    End Sub

    <Fact>
    Public Sub ReportForms()
        Dim id = _Save("BREG", "Business Registration")
        Dim definitionId = _Row($"INSERT INTO report_definitions (name) VALUES ('Renewal') RETURNING report_definition_id AS ""Value""")
        _service.UpdateInstrumentTypeReportDefinition(id, ReportTypes.BusinessRegistrationForms, definitionId)
        ' 13 is stored as given, with no definition row behind it.
        _service.UpdateInstrumentTypeReportDefinition(id, ReportTypes.CPLRenewalForms, 13)
        Assert.Equal(definitionId, _service.GetReportDefinitionIdForInstrumentTypeAndReportType(id, ReportTypes.BusinessRegistrationForms))
        Assert.Equal("Renewal", _service.GetReportDefinitionsForInstrumentType(id).Single().Name)
        Assert.Equal(13, _service.GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {id}, ReportTypes.CPLRenewalForms).Single().ReportDefinitionId)
        ' Nothing removes the business-registration link, leaving only the CPL renewal one.
        _service.UpdateInstrumentTypeReportDefinition(id, ReportTypes.BusinessRegistrationForms, Nothing)
        Assert.Equal(13, _service.GetInstrumentFormsForInstrumentType(id).Single().ReportDefinitionId)
    End Sub

    <Fact>
    Public Sub WhatUsesAnInstrument()
        Dim survey = _Save(New InstrumentEntity With {.Code = "SURV", .Name = "Survey", .BookTypeId = 8, .CustomFieldGroupId = 9})
        ' NOBOOK has no book type or custom field group, so each list below holds only the survey.
        _Save("NOBOOK", "No Book")
        Assert.Equal({survey}, _service.GetInstrumentIDsAssciatedToBookType(8))
        Assert.Equal(8, _service.GetBookTypeAssociatedInstrumentsList().Single().AssociatedId)
        Assert.Equal("Survey", _service.GetCustomFieldGroupAssociatedInstrumentsList().Single().InstrumentName)
    End Sub
End Class
