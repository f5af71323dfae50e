Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Xunit

Public Class BookVaultServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As BookVaultService
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New(db As DatabaseFixture)
        _service = New BookVaultService(db.ConnectionString)
        Directory.CreateDirectory(_folder)
        Call New UtilitiesService(db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = _folder})
    End Sub

    Private Function _Image(parentId As Integer, name As String) As BookVaultImageEntity
        File.WriteAllText(Path.Combine(_folder, name & ".tif"), name)
        Dim image As New BookVaultImageEntity With {.ParentId = parentId, .Name = name, .FileName = name & ".tif"}
        _service.SaveImage(image)
        Return image
    End Function

    <Fact>
    Public Sub Items_SaveNameFlagsChildrenCountsAndTruncate()
        Dim vault As New BookVaultEntity With {.Name = "Vault A"}
        _service.SaveVault(vault)
        Dim page = _Image(vault.BookVaultId, "v1")
        Assert.Equal(vault.BookVaultId, _service.GetParentId(page.BookVaultId))
        Assert.True(_service.IsNameUsed(Nothing, 0, "vault a"))
        Assert.False(_service.IsNameUsed(vault.BookVaultId, page.BookVaultId, "v1"))
        Assert.True(_service.HasActiveChildren(vault.BookVaultId))
        _service.UpdateRemovedFlag(page.BookVaultId, True)
        Assert.False(_service.HasActiveChildren(vault.BookVaultId))
        _service.UpdateBookVaultItemName(vault.BookVaultId, "Vault B")
        _service.UpdateRestrictedFlag(vault.BookVaultId, True)
        Assert.True(_service.IsNameUsed(Nothing, 0, "Vault B"))
        Assert.True(_service.GetVaultCount() >= 1 AndAlso _service.GetImagesCount() >= 1)
        _service.TruncateTables()
        Assert.Equal(0, _service.GetVaultCount() + _service.GetImagesCount())
    End Sub

    <Fact>
    Public Sub FilesAndExport_DeleteImagesAndExportBranch()
        Dim vault As New BookVaultEntity With {.Name = "Books"}
        _service.SaveVault(vault)
        _Image(vault.BookVaultId, "b1")
        _service.UpdateRemovedFlag(_Image(vault.BookVaultId, "b2").BookVaultId, True)
        Dim exportPath As String = Path.Combine(_folder, "export")
        Dim args As New ExportBookVaultArgs With {.ExportPath = exportPath}
        Assert.Equal(2, _service.GetExportMax(args))
        Assert.Equal(3, _service.GetExportMax(New ExportBookVaultArgs With {.IncludeRemoved = True}))
        _service.ExportBookVault(args)
        Assert.Equal({"b1.tif"}, Directory.GetFiles(Path.Combine(exportPath, "Books")).Select(Function(f) Path.GetFileName(f)))
        _service.DeleteListingImages(New BookVaultCriteria With {.BookVaultId = vault.BookVaultId})
        Assert.False(File.Exists(Path.Combine(_folder, "b1.tif")))
        Assert.Equal(1, _service.GetExportMax(args))
    End Sub
End Class
