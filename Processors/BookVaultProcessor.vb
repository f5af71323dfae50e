Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The book vault: a tree of named vaults holding scanned page images. Vaults and images share one
''' id sequence, so the item members take the id of either.
''' </summary>
Partial Public Class BookVaultProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Items "
    ''' <summary>Adds a new vault (id 0; the id comes back on the entity) or updates a stored one.</summary>
    Public Sub SaveVault(ByRef vaultEntity As BookVaultEntity)
        Using context = CreateContext()
            ' Update adds an entity whose generated key is not set yet.
            context.Update(vaultEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub SaveImage(ByRef imageEntity As BookVaultImageEntity)
        Using context = CreateContext()
            context.Update(imageEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetParentId(bookVaultId As Integer) As Integer?
        Using context = CreateContext()
            Dim vault = context.BookVaults.Find(bookVaultId)
            If vault IsNot Nothing Then Return vault.ParentId
            Return context.BookVaultImages.Find(bookVaultId)?.ParentId
        End Using
    End Function

    ''' <summary>True when another vault or image under the same parent has the name (any case).</summary>
    Public Function IsNameUsed(parentId As Integer?, bookVaultId As Integer, nameToCheck As String) As Boolean
        Dim name As String = If(nameToCheck, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            Dim vaults = context.BookVaults.Where(Function(v) v.BookVaultId <> bookVaultId AndAlso v.Name.ToLower() = name)
            If Not parentId.HasValue Then Return vaults.Any(Function(v) v.ParentId Is Nothing)
            Dim parent As Integer = parentId.Value
            Return vaults.Any(Function(v) v.ParentId.Value = parent) OrElse
                context.BookVaultImages.Any(Function(i) i.ParentId = parent AndAlso i.BookVaultId <> bookVaultId AndAlso i.Name.ToLower() = name)
        End Using
    End Function

    ''' <summary>True when a vault or image directly under the vault is not removed.</summary>
    Public Function HasActiveChildren(bookVaultId As Integer) As Boolean
        Using context = CreateContext()
            Return context.BookVaults.Any(Function(v) v.ParentId.Value = bookVaultId AndAlso Not v.Removed) OrElse
                context.BookVaultImages.Any(Function(i) i.ParentId = bookVaultId AndAlso Not i.Removed)
        End Using
    End Function

    Public Sub UpdateBookVaultItemName(bookVaultId As Integer, name As String)
        _UpdateItem(bookVaultId, Sub(v) v.Name = name, Sub(i) i.Name = name)
    End Sub

    Public Sub UpdateRemovedFlag(bookVaultId As Integer, removed As Boolean)
        _UpdateItem(bookVaultId, Sub(v) v.Removed = removed, Sub(i) i.Removed = removed)
    End Sub

    Public Sub UpdateRestrictedFlag(bookVaultId As Integer, isPrivate As Boolean)
        _UpdateItem(bookVaultId, Sub(v) v.Restricted = isPrivate, Sub(i) i.Restricted = isPrivate)
    End Sub

    Public Function GetVaultCount() As Integer
        Using context = CreateContext()
            Return context.BookVaults.Count()
        End Using
    End Function

    Public Function GetImagesCount() As Integer
        Using context = CreateContext()
            Return context.BookVaultImages.Count()
        End Using
    End Function

    ''' <summary>Empties the book vault (rows only; the files stay) and starts the ids again at 1.</summary>
    Public Sub TruncateTables()
        Using context = CreateContext()
            context.Database.ExecuteSqlRaw("TRUNCATE book_vaults, book_vault_images; ALTER SEQUENCE book_vault_id_seq RESTART")
        End Using
    End Sub
#End Region
#Region " Files And Export "
    ''' <summary>Deletes the images of the criteria's vault, rows and files.</summary>
    Public Sub DeleteListingImages(criteria As BookVaultCriteria, resourcePath As String)
        Using context = CreateContext()
            Dim rows = context.BookVaultImages.Where(Function(i) i.ParentId = criteria.BookVaultId).ToList()
            For Each row In rows
                ArchiveFiles.DeleteImageFile(resourcePath, row.FileName)
            Next
            context.BookVaultImages.RemoveRange(rows)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>How many vaults and images the export would write.</summary>
    Public Function GetExportMax(exportBookVaultArgs As ExportBookVaultArgs) As Integer
        Using context = CreateContext()
            Dim selection = _SelectForExport(context, exportBookVaultArgs)
            Return selection.Folders.Count + selection.Images.Count
        End Using
    End Function

    ''' <summary>Writes a folder for each selected vault under the export path and copies its images into it.</summary>
    Public Sub ExportBookVault(args As ExportBookVaultArgs)
        Dim resourcePath As String = New UtilitiesProcessor(ConnectionString).GetGlobalOption("resource_path")
        Using context = CreateContext()
            Dim selection = _SelectForExport(context, args)
            ArchiveFiles.ExportFiles(selection.Folders, selection.Images.Select(Function(i) (i.ParentId, i.FileName)), resourcePath, args.ExportPath)
        End Using
    End Sub
#End Region
#Region " Private Methods "
    Private Sub _UpdateItem(bookVaultId As Integer, changeVault As Action(Of BookVaultEntity), changeImage As Action(Of BookVaultImageEntity))
        Using context = CreateContext()
            Dim vault = context.BookVaults.Find(bookVaultId)
            Dim image = If(vault Is Nothing, context.BookVaultImages.Find(bookVaultId), Nothing)
            If vault IsNot Nothing Then
                changeVault(vault)
            ElseIf image IsNot Nothing Then
                changeImage(image)
            Else
                Throw New ArgumentException($"No book vault item has the id {bookVaultId}.", NameOf(bookVaultId))
            End If
            context.SaveChanges()
        End Using
    End Sub

    Private Shared Function _SelectForExport(context As DocuProContext, args As ExportBookVaultArgs) As (Folders As Dictionary(Of Integer, String), Images As List(Of BookVaultImageEntity))
        Dim includeRemoved As Boolean = args.IncludeRemoved, includeRestricted As Boolean = args.IncludeRestricted
        Dim vaults = context.BookVaults.AsNoTracking().Where(Function(v) (includeRemoved OrElse Not v.Removed) AndAlso (includeRestricted OrElse Not v.Restricted)).ToList()
        Dim folders = ArchiveFiles.MapFolders(vaults.Select(Function(v) (v.BookVaultId, v.ParentId, v.Name)), args.BookVaultId)
        Dim images = context.BookVaultImages.AsNoTracking().Where(Function(i) (includeRemoved OrElse Not i.Removed) AndAlso (includeRestricted OrElse Not i.Restricted)).
            OrderBy(Function(i) i.PageNumber).AsEnumerable().Where(Function(i) folders.ContainsKey(i.ParentId)).ToList()
        Return (folders, images)
    End Function
#End Region
End Class
