Imports System.IO
Imports System.Text.Json
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync

''' <summary>The historical index: a tree of listings holding page images (see ArchiveTree).</summary>
Partial Public Class HistoricalIndexProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ' Set after the base constructor, so it sees the connection string.
    Private ReadOnly _tree As New ArchiveTree(ConnectionString, "historical_index_listings", "historical_index_images", "historical_index_id")
    ' Written beside the exported files; ExportHistoricalIndexInformation reads it back.
    Private Const _exportInformationFileName As String = "historical_index_export.json"
#End Region
#Region " Items "
    Public Sub SaveListing(ByRef listingEntity As HistoricalIndexListingEntity)
        ' Listings and images are both saved through _tree, and the entity is passed on by
        ' reference.
        _tree.Save(listingEntity)
    End Sub

    Public Sub SaveImage(ByRef imageEntity As HistoricalIndexImageEntity)
        _tree.Save(imageEntity)
    End Sub

    Public Function GetParentId(historicalIndexId As Integer) As Integer?
        Return _tree.GetParentId(historicalIndexId)
    End Function

    Public Function IsNameUsed(parentId As Integer?, historicalIndexId As Integer, nameToCheck As String) As Boolean
        Return _tree.IsNameUsed(parentId, historicalIndexId, nameToCheck)
    End Function

    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
        ' The column name is passed as text to the tree, so it must match the listing and image
        ' tables.
        _tree.SetValue(historicalIndexId, "name", name)
    End Sub

    Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
        _tree.SetValue(historicalIndexId, "removed", removed)
    End Sub

    Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, isPrivate As Boolean)
        ' The caller's isPrivate value is stored in the "restricted" column.
        _tree.SetValue(historicalIndexId, "restricted", isPrivate)
    End Sub

    Public Function GetListingsCount() As Integer
        ' The images flag picks which of the two tables is counted.
        Return _tree.Count(images:=False)
    End Function

    Public Function GetImagesCount() As Integer
        Return _tree.Count(images:=True)
    End Function

    Public Sub TruncateTables()
        _tree.Truncate()
    End Sub
#End Region
#Region " Image Files "
    Public Sub DeleteImage(imageEntity As HistoricalIndexImageEntity, resourcePath As String)
        ' Matching on historical_index_id removes just this image.
        _tree.DeleteImages("historical_index_id", imageEntity.HistoricalIndexId, resourcePath)
    End Sub

    Public Sub DeleteListingImages(historicalIndexListingId As Integer, resourcePath As String)
        ' Matching on parent_id removes every image under the listing.
        _tree.DeleteImages("parent_id", historicalIndexListingId, resourcePath)
    End Sub

    Public Sub FixFileNames(historicalIndexListingId As Integer, resourcePath As String)
        _tree.FixFileNames(historicalIndexListingId, resourcePath)
    End Sub
#End Region
#Region " Export "
    Public Function GetExportMax(args As ExportHistoricalIndexArgs) As Integer
        ' Builds the same selection as ExportHistoricalIndex with the same arguments, so the total
        ' matches the number of folders plus images that export will handle, unless the data
        ' changes in between.
        Dim selection = _tree.SelectForExport(args.HistoricalIndexId, args.IncludeRemoved, args.IncludeRestricted)
        Return selection.Folders.Count + selection.Images.Count
    End Function

    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        Dim selection = _tree.SelectForExport(args.HistoricalIndexId, args.IncludeRemoved, args.IncludeRestricted)
        Dim results As New iDocHistoricalIndexExportResults With {.ExportDate = Now, .ListingCount = selection.Folders.Count}
        ' The resource path is read from the global option at export time, and ArchiveTree.Export
        ' returns the list of files it wrote.
        results.Files = ArchiveTree.Export(selection, New UtilitiesProcessor(ConnectionString).GetGlobalOption("resource_path"), args.ExportPath)
        ' Overwrites any information file from an earlier export to the same path.
        File.WriteAllText(Path.Combine(args.ExportPath, _exportInformationFileName), JsonSerializer.Serialize(results))
    End Sub

    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        ' File.ReadAllText throws when no export has been written to exportPath.
        Return JsonSerializer.Deserialize(Of iDocHistoricalIndexExportResults)(File.ReadAllText(Path.Combine(exportPath, _exportInformationFileName)))
    End Function
#End Region
End Class
