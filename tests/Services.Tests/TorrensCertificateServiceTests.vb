Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Xunit

''' <summary>
''' Each test builds on certificate types that the fixture's database already holds.
''' </summary>
Public Class TorrensCertificateServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As TorrensCertificateService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New TorrensCertificateService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Certificates_AddFindTypesAndOption()
        Dim types = _service.GetCertificateTypesForSelection(New TorrensCertificateLookupItemCriteria With {.IncludeBlankEntry = True})
        ' Four entries, counting the blank entry that IncludeBlankEntry adds at the start.
        Assert.Equal(4, types.Count)
        Dim duplicate = types.Single(Function(t) t.Display = "Owner's Duplicate").Value
        Assert.Equal(TorrensCertificateInternalTypes.Duplicate, _service.GetCertificateInternalTypeForCertificateType(duplicate))
        _service.AddTorrensCertificateEntity(New TorrensCertificateEntity With {.CertificateNumber = "C-1001", .CertificateTypeId = duplicate})
        ' An unknown certificate number yields an id that is not positive, rather than throwing.
        Assert.Equal({True, False}, {_service.GetCertificateID("C-1001") > 0, _service.GetCertificateID("C-9999") > 0})
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "torrens_auto_doc_indexing", .OptionValue = "1"})
        ' The office-wide value "1" reads as True.
        Assert.True(_service.GetAutoDocumentIndexingOption())
    End Sub
End Class
