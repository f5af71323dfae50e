Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Xunit

Public Class BookVaultServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As BookVaultService, _folder As String

    Public Sub New(db As DatabaseFixture)
        _service = New BookVaultService(db.ConnectionString)
        _folder = ResourceFolder.Create(db)
    End Sub

    Private Function _Items(name As String, ParamArray pages As String()) As List(Of Integer)
        Dim vault As New BookVaultEntity With {.Name = name}
        _service.SaveVault(vault)
        Dim ids As New List(Of Integer) From {vault.BookVaultId}
        For Each page In pages
            File.WriteAllText(Path.Combine(_folder, page), page)
            Dim image As New BookVaultImageEntity With {.ParentId = vault.BookVaultId, .Name = page, .FileName = page}
            _service.SaveImage(image)
            ids.Add(image.BookVaultId)
        Next
        Return ids
    End Function

    <Fact>
    Public Sub Items()
        Dim ids = _Items("Vault A", "v1")
        Assert.Equal(ids(0), _service.GetParentId(ids(1)))
        Assert.True(_service.HasActiveChildren(ids(0)))
        _service.UpdateRemovedFlag(ids(1), True)
        _service.UpdateBookVaultItemName(ids(0), "Vault B")
        _service.UpdateRestrictedFlag(ids(0), True)
        Assert.False(_service.HasActiveChildren(ids(0)))
        Assert.True(_service.IsNameUsed(Nothing, 0, "vault b"))
        _service.TruncateTables()
        Assert.Equal(0, _service.GetVaultCount() + _service.GetImagesCount())
    End Sub

    <Fact>
    Public Sub FilesAndExport()
        Dim ids = _Items("Books", "b1", "b2")
        _service.UpdateRemovedFlag(ids(2), True)
        Dim args As New ExportBookVaultArgs With {.ExportPath = Path.Combine(_folder, "out"), .BookVaultId = ids(0)}
        Assert.Equal(2, _service.GetExportMax(args))
        _service.ExportBookVault(args)
        _service.DeleteListingImages(New BookVaultCriteria With {.BookVaultId = ids(0)})
        Assert.Equal({"b1"}, Directory.GetFiles(Path.Combine(args.ExportPath, "Books")).Select(AddressOf Path.GetFileName))
        Assert.Empty(Directory.GetFiles(_folder))
    End Sub
End Class
