Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports Xunit

''' <summary>
''' Through IClassFixture, both tests share one database, so rows saved by one test are visible to
''' the other.
''' </summary>
Public Class BookVaultServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As BookVaultService, _folder As String

    Public Sub New(db As DatabaseFixture)
        _service = New BookVaultService(db.ConnectionString)
        _folder = ResourceFolder.Create(db)
    End Sub

    ''' <summary>
    ''' Relies on SaveVault filling BookVaultId on the entity it is given.
    ''' </summary>
    Private Function _Vault(name As String) As Integer
        Dim vault As New BookVaultEntity With {.Name = name}
        _service.SaveVault(vault)
        Return vault.BookVaultId
    End Function

    <Fact>
    Public Sub Items()
        Dim image As New BookVaultImageEntity With {.ParentId = _Vault("A"), .Name = "v1"}
        _service.SaveImage(image)
        _service.UpdateRemovedFlag(image.BookVaultId, True)
        _service.UpdateBookVaultItemName(image.ParentId, "B")
        _service.UpdateRestrictedFlag(image.ParentId, True)
        ' The only child is marked removed, so HasActiveChildren is False. IsNameUsed matches "b"
        ' against the renamed "B", so names are compared regardless of case.
        Assert.Equal((image.ParentId, False, True), (_service.GetParentId(image.BookVaultId).Value, _service.HasActiveChildren(image.ParentId), _service.IsNameUsed(Nothing, 0, "b")))
        _service.TruncateTables()
        Assert.Equal(0, _service.GetVaultCount() + _service.GetImagesCount())
    End Sub

    <Fact>
    Public Sub FilesAndExport()
        Dim args As New ExportBookVaultArgs With {.ExportPath = Path.Combine(_folder, "out"), .BookVaultId = _Vault("Books")}
        For Each page In {"b1", "b2"}
            File.WriteAllText(Path.Combine(_folder, page), page)
            ' b2 is saved as removed, so it should be counted but not exported.
            _service.SaveImage(New BookVaultImageEntity With {.ParentId = args.BookVaultId.Value, .Name = page, .FileName = page, .Removed = page = "b2"})
        Next
        ' GetExportMax counts the removed image too, giving 2.
        Assert.Equal(2, _service.GetExportMax(args))
        _service.ExportBookVault(args)
        _service.DeleteListingImages(New DocuProCommon.Criteria.BookVaultCriteria With {.BookVaultId = args.BookVaultId.Value})
        ' The export goes to a subfolder named after the vault and holds only the image that is
        ' not removed.
        Assert.Equal({"b1"}, Directory.GetFiles(Path.Combine(args.ExportPath, "Books")).Select(AddressOf Path.GetFileName))
        ' Only top-level files are listed, so the "out" folder does not count. Both source files
        ' must be gone after DeleteListingImages.
        Assert.Empty(Directory.GetFiles(_folder))
    End Sub
End Class
