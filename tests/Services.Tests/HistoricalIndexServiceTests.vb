Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports Xunit

Public Class HistoricalIndexServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As HistoricalIndexService, _folder As String

    Public Sub New(db As DatabaseFixture)
        _service = New HistoricalIndexService(db.ConnectionString)
        ' Each test instance gets a new temporary folder, stored as the resource_path option.
        _folder = ResourceFolder.Create(db)
    End Sub

    Private Function _Listing(name As String, Optional parentId As Integer? = Nothing) As Integer
        Dim listing As New HistoricalIndexListingEntity With {.Name = name, .ParentId = parentId}
        _service.SaveListing(listing)
        Return listing.HistoricalIndexId
    End Function

    ''' <summary>
    ''' Writes a file named after the item, with its own name as content, and saves an image record
    ''' that points at it.
    ''' </summary>
    Private Function _Image(parentId As Integer, name As String) As HistoricalIndexImageEntity
        File.WriteAllText(Path.Combine(_folder, name), name)
        Dim image As New HistoricalIndexImageEntity With {.ParentId = parentId, .Name = name, .FileName = name}
        _service.SaveImage(image)
        Return image
    End Function

    <Fact>
    Public Sub Items()
        Dim book = _Listing("Deeds"), page = _Image(book, "p1").HistoricalIndexId
        _service.UpdateRemovedFlag(book, True)
        _service.UpdateRestrictedFlag(page, True)
        ' GetParentId gives the listing, and "P1" counts as used under that listing against "p1"
        ' when the id passed is 0, so the name check ignores case.
        Assert.Equal((book, True), (_service.GetParentId(page).Value, _service.IsNameUsed(book, 0, "P1")))
        _service.TruncateTables()
        ' Truncating empties both listings and images.
        Assert.Equal(0, _service.GetListingsCount() + _service.GetImagesCount())
    End Sub

    <Fact>
    Public Sub ImageFiles()
        Dim book = _Listing("Plats"), first = _Image(book, "a1")
        _service.UpdateHistoricalIndexItemName(_Image(book, "a2").HistoricalIndexId, "P2")
        ' Renaming only changes the record; FixFileNames then renames the file on disk to "P2".
        _service.FixFileNames(book)
        _service.DeleteImage(first)
        ' Deleting the first image removes its file, leaving only the renamed one.
        Assert.Equal(Path.Combine(_folder, "P2"), Directory.GetFiles(_folder).Single())
        _service.DeleteListingImages(book)
        Assert.Empty(Directory.GetFiles(_folder))
    End Sub

    <Fact>
    Public Sub Export()
        Dim args As New ExportHistoricalIndexArgs With {.ExportPath = Path.Combine(_folder, "out"), .HistoricalIndexId = _Listing("Deeds")}
        _Image(_Listing("Vol", args.HistoricalIndexId), "m1")
        ' Deeds, its child Vol and the image m1 give 3.
        Assert.Equal(3, _service.GetExportMax(args))
        _service.ExportHistoricalIndex(args)
        ' The export lays out folders by listing name, and the information call lists files
        ' relative to the export path.
        Assert.Equal(Path.Combine("Deeds", "Vol", "m1"), _service.ExportHistoricalIndexInformation(args.ExportPath).Files.Single())
    End Sub
End Class

Friend Module ResourceFolder
    Friend Function Create(db As DatabaseFixture) As String
        ' Creates a new uniquely named folder under the system temp folder.
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Call New UtilitiesService(db.ConnectionString).SetOption(New DocuProCommon.Criteria.OptionCriteria With {.OptionKey = "resource_path", .OptionValue = folder})
        Return folder
    End Function
End Module
