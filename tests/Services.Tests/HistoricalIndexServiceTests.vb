Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Xunit

Public Class HistoricalIndexServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As HistoricalIndexService
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New(db As DatabaseFixture)
        _service = New HistoricalIndexService(db.ConnectionString)
        Directory.CreateDirectory(_folder)
        Call New UtilitiesService(db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = _folder})
    End Sub

    Private Function _Image(parentId As Integer, name As String) As HistoricalIndexImageEntity
        File.WriteAllText(Path.Combine(_folder, name & ".tif"), name)
        Dim image As New HistoricalIndexImageEntity With {.ParentId = parentId, .Name = name, .FileName = name & ".tif"}
        _service.SaveImage(image)
        Return image
    End Function

    <Fact>
    Public Sub Items_SaveNameFlagsCountsAndTruncate()
        Dim book As New HistoricalIndexListingEntity With {.Name = "Deeds 1890"}
        _service.SaveListing(book)
        Dim page = _Image(book.HistoricalIndexId, "p1")
        Assert.True(page.HistoricalIndexId > book.HistoricalIndexId)
        Assert.Null(_service.GetParentId(book.HistoricalIndexId))
        Assert.Equal(book.HistoricalIndexId, _service.GetParentId(page.HistoricalIndexId))
        Assert.True(_service.IsNameUsed(Nothing, 0, "deeds 1890"))
        Assert.False(_service.IsNameUsed(Nothing, book.HistoricalIndexId, "Deeds 1890"))
        Assert.True(_service.IsNameUsed(book.HistoricalIndexId, 0, "P1"))
        _service.UpdateHistoricalIndexItemName(page.HistoricalIndexId, "Page 1")
        _service.UpdateRemovedFlag(book.HistoricalIndexId, True)
        _service.UpdateRestrictedFlag(page.HistoricalIndexId, True)
        Assert.True(_service.IsNameUsed(book.HistoricalIndexId, 0, "page 1"))
        Assert.True(_service.GetListingsCount() >= 1 AndAlso _service.GetImagesCount() >= 1)
        Assert.Throws(Of ArgumentException)(Sub() _service.UpdateRemovedFlag(-5, True))
        _service.TruncateTables()
        Assert.Equal(0, _service.GetListingsCount() + _service.GetImagesCount())
    End Sub

    <Fact>
    Public Sub ImageFiles_DeleteAndFixNames()
        Dim book As New HistoricalIndexListingEntity With {.Name = "Plats"}
        _service.SaveListing(book)
        Dim first = _Image(book.HistoricalIndexId, "a1"), second = _Image(book.HistoricalIndexId, "a2")
        _service.UpdateHistoricalIndexItemName(second.HistoricalIndexId, "Page 2")
        _service.FixFileNames(book.HistoricalIndexId)
        Assert.True(File.Exists(Path.Combine(_folder, "Page 2.tif")))
        Assert.False(File.Exists(Path.Combine(_folder, "a2.tif")))
        _service.DeleteImage(first)
        Assert.False(File.Exists(Path.Combine(_folder, "a1.tif")))
        _service.DeleteListingImages(book.HistoricalIndexId)
        Assert.False(File.Exists(Path.Combine(_folder, "Page 2.tif")))
        Assert.False(_service.IsNameUsed(book.HistoricalIndexId, 0, "Page 2"))
    End Sub

    <Fact>
    Public Sub Export_WritesSelectedBranchAndItsInformation()
        Dim book As New HistoricalIndexListingEntity With {.Name = "Mortgages"}
        _service.SaveListing(book)
        Dim volume As New HistoricalIndexListingEntity With {.Name = "Vol 1", .ParentId = book.HistoricalIndexId}
        _service.SaveListing(volume)
        _Image(volume.HistoricalIndexId, "m1")
        _service.UpdateRestrictedFlag(_Image(volume.HistoricalIndexId, "m2").HistoricalIndexId, True)
        Dim exportPath As String = Path.Combine(_folder, "export")
        Dim args As New ExportHistoricalIndexArgs With {.ExportPath = exportPath, .HistoricalIndexId = book.HistoricalIndexId}
        Assert.Equal(3, _service.GetExportMax(args))
        _service.ExportHistoricalIndex(args)
        Assert.True(File.Exists(Path.Combine(exportPath, "Mortgages", "Vol 1", "m1.tif")))
        Dim information = _service.ExportHistoricalIndexInformation(exportPath)
        Assert.Equal(2, information.ListingCount)
        Assert.Equal(Path.Combine("Mortgages", "Vol 1", "m1.tif"), information.Files.Single())
        Assert.Throws(Of ArgumentException)(Sub() _service.ExportHistoricalIndexInformation(" "))
    End Sub
End Class
