Imports System.IO
Imports System.Text.Json
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The historical index: a tree of named listings holding scanned page images. Listings and images
''' share one id sequence, so the item members take the id of either.
''' </summary>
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
    ' Written beside the exported files; ExportHistoricalIndexInformation reads it back.
    Private Const _exportInformationFileName As String = "historical_index_export.json"
#End Region
#Region " Items "
    ''' <summary>Adds a new listing (id 0; the id comes back on the entity) or updates a stored one.</summary>
    Public Sub SaveListing(ByRef listingEntity As HistoricalIndexListingEntity)
        Using context = CreateContext()
            ' Update adds an entity whose generated key is not set yet.
            context.Update(listingEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub SaveImage(ByRef imageEntity As HistoricalIndexImageEntity)
        Using context = CreateContext()
            context.Update(imageEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetParentId(historicalIndexId As Integer) As Integer?
        Using context = CreateContext()
            Dim listing = context.HistoricalIndexListings.Find(historicalIndexId)
            If listing IsNot Nothing Then Return listing.ParentId
            Return context.HistoricalIndexImages.Find(historicalIndexId)?.ParentId
        End Using
    End Function

    ''' <summary>True when another listing or image under the same parent has the name (any case).</summary>
    Public Function IsNameUsed(parentId As Integer?, historicalIndexId As Integer, nameToCheck As String) As Boolean
        Dim name As String = If(nameToCheck, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            Dim listings = context.HistoricalIndexListings.Where(Function(l) l.HistoricalIndexId <> historicalIndexId AndAlso l.Name.ToLower() = name)
            If Not parentId.HasValue Then Return listings.Any(Function(l) l.ParentId Is Nothing)
            Dim parent As Integer = parentId.Value
            Return listings.Any(Function(l) l.ParentId.Value = parent) OrElse
                context.HistoricalIndexImages.Any(Function(i) i.ParentId = parent AndAlso i.HistoricalIndexId <> historicalIndexId AndAlso i.Name.ToLower() = name)
        End Using
    End Function

    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
        _UpdateItem(historicalIndexId, Sub(l) l.Name = name, Sub(i) i.Name = name)
    End Sub

    Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
        _UpdateItem(historicalIndexId, Sub(l) l.Removed = removed, Sub(i) i.Removed = removed)
    End Sub

    Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, isPrivate As Boolean)
        _UpdateItem(historicalIndexId, Sub(l) l.Restricted = isPrivate, Sub(i) i.Restricted = isPrivate)
    End Sub

    Public Function GetListingsCount() As Integer
        Using context = CreateContext()
            Return context.HistoricalIndexListings.Count()
        End Using
    End Function

    Public Function GetImagesCount() As Integer
        Using context = CreateContext()
            Return context.HistoricalIndexImages.Count()
        End Using
    End Function

    ''' <summary>Empties the index (rows only; the files stay) and starts the ids again at 1.</summary>
    Public Sub TruncateTables()
        Using context = CreateContext()
            context.Database.ExecuteSqlRaw("TRUNCATE historical_index_listings, historical_index_images; ALTER SEQUENCE historical_index_id_seq RESTART")
        End Using
    End Sub
#End Region
#Region " Image Files "
    Public Sub DeleteImage(imageEntity As HistoricalIndexImageEntity, resourcePath As String)
        Using context = CreateContext()
            Dim row = context.HistoricalIndexImages.Find(imageEntity.HistoricalIndexId)
            ArchiveFiles.DeleteImageFile(resourcePath, If(row?.FileName, imageEntity.FileName))
            If row IsNot Nothing Then context.HistoricalIndexImages.Remove(row)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub DeleteListingImages(historicalIndexListingId As Integer, resourcePath As String)
        Using context = CreateContext()
            Dim rows = context.HistoricalIndexImages.Where(Function(i) i.ParentId = historicalIndexListingId).ToList()
            For Each row In rows
                ArchiveFiles.DeleteImageFile(resourcePath, row.FileName)
            Next
            context.HistoricalIndexImages.RemoveRange(rows)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Renames each image file of the listing to its image's name and stores the new file name.</summary>
    Public Sub FixFileNames(historicalIndexListingId As Integer, resourcePath As String)
        Using context = CreateContext()
            For Each row In context.HistoricalIndexImages.Where(Function(i) i.ParentId = historicalIndexListingId).ToList()
                row.FileName = ArchiveFiles.RenameImageFile(resourcePath, row.FileName, row.Name)
            Next
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Export "
    ''' <summary>How many listings and images the export would write.</summary>
    Public Function GetExportMax(exportHistoricalIndexArgs As ExportHistoricalIndexArgs) As Integer
        Using context = CreateContext()
            Dim selection = _SelectForExport(context, exportHistoricalIndexArgs)
            Return selection.Folders.Count + selection.Images.Count
        End Using
    End Function

    ''' <summary>
    ''' Writes a folder for each selected listing under the export path, copies its images into it
    ''' and records what was written in the information file.
    ''' </summary>
    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        Dim resourcePath As String = New UtilitiesProcessor(ConnectionString).GetGlobalOption("resource_path")
        Using context = CreateContext()
            Dim selection = _SelectForExport(context, args)
            Dim results As New iDocHistoricalIndexExportResults With {.ExportDate = Now, .ListingCount = selection.Folders.Count}
            results.Files = ArchiveFiles.ExportFiles(selection.Folders, selection.Images.Select(Function(i) (i.ParentId, i.FileName)), resourcePath, args.ExportPath)
            results.ImageCount = results.Files.Count
            File.WriteAllText(Path.Combine(args.ExportPath, _exportInformationFileName), JsonSerializer.Serialize(results))
        End Using
    End Sub

    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        Return JsonSerializer.Deserialize(Of iDocHistoricalIndexExportResults)(File.ReadAllText(Path.Combine(exportPath, _exportInformationFileName)))
    End Function
#End Region
#Region " Private Methods "
    Private Sub _UpdateItem(historicalIndexId As Integer, changeListing As Action(Of HistoricalIndexListingEntity), changeImage As Action(Of HistoricalIndexImageEntity))
        Using context = CreateContext()
            Dim listing = context.HistoricalIndexListings.Find(historicalIndexId)
            Dim image = If(listing Is Nothing, context.HistoricalIndexImages.Find(historicalIndexId), Nothing)
            If listing IsNot Nothing Then
                changeListing(listing)
            ElseIf image IsNot Nothing Then
                changeImage(image)
            Else
                Throw New ArgumentException($"No historical index item has the id {historicalIndexId}.", NameOf(historicalIndexId))
            End If
            context.SaveChanges()
        End Using
    End Sub

    Private Shared Function _SelectForExport(context As DocuProContext, args As ExportHistoricalIndexArgs) As (Folders As Dictionary(Of Integer, String), Images As List(Of HistoricalIndexImageEntity))
        Dim includeRemoved As Boolean = args.IncludeRemoved, includeRestricted As Boolean = args.IncludeRestricted
        Dim listings = context.HistoricalIndexListings.AsNoTracking().Where(Function(l) (includeRemoved OrElse Not l.Removed) AndAlso (includeRestricted OrElse Not l.Restricted)).ToList()
        Dim folders = ArchiveFiles.MapFolders(listings.Select(Function(l) (l.HistoricalIndexId, l.ParentId, l.Name)), args.HistoricalIndexId)
        Dim images = context.HistoricalIndexImages.AsNoTracking().Where(Function(i) (includeRemoved OrElse Not i.Removed) AndAlso (includeRestricted OrElse Not i.Restricted)).
            OrderBy(Function(i) i.PageNumber).AsEnumerable().Where(Function(i) folders.ContainsKey(i.ParentId)).ToList()
        Return (folders, images)
    End Function
#End Region
End Class
