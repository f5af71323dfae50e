Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities

''' <summary>The book vault: a tree of vaults holding page images (see ArchiveTree).</summary>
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
#Region " Private Class Members "
    ''' <summary>
    ''' VB runs field initializers after MyBase.New, so the base constructor has already set
    ''' ConnectionString here; the tree works on book_vaults and book_vault_images, keyed by
    ''' book_vault_id.
    ''' </summary>
    Private ReadOnly _tree As New ArchiveTree(ConnectionString, "book_vaults", "book_vault_images", "book_vault_id")
#End Region
#Region " Items "
    ''' <summary>
    ''' ArchiveTree saves through Update and SaveChanges, so a new vault gets its generated id on
    ''' the same object the caller holds.
    ''' </summary>
    Public Sub SaveVault(ByRef vaultEntity As BookVaultEntity)
        _tree.Save(vaultEntity)
    End Sub

    Public Sub SaveImage(ByRef imageEntity As BookVaultImageEntity)
        _tree.Save(imageEntity)
    End Sub

    Public Function GetParentId(bookVaultId As Integer) As Integer?
        Return _tree.GetParentId(bookVaultId)
    End Function

    ''' <summary>
    ''' Checks vaults and images alike, ignoring case and the item's own id; a Nothing parent is
    ''' matched as 0, the top level.
    ''' </summary>
    Public Function IsNameUsed(parentId As Integer?, bookVaultId As Integer, nameToCheck As String) As Boolean
        Return _tree.IsNameUsed(parentId, bookVaultId, nameToCheck)
    End Function

    ' A vault or image directly under the vault that is not removed.
    Public Function HasActiveChildren(bookVaultId As Integer) As Boolean
        Return _tree.HasActiveChildren(bookVaultId)
    End Function

    ''' <summary>
    ''' Vaults and images share ids, so this updates whichever table holds the id; an unknown id
    ''' throws ArgumentException.
    ''' </summary>
    Public Sub UpdateBookVaultItemName(bookVaultId As Integer, name As String)
        _tree.SetValue(bookVaultId, "name", name)
    End Sub

    Public Sub UpdateRemovedFlag(bookVaultId As Integer, removed As Boolean)
        _tree.SetValue(bookVaultId, "removed", removed)
    End Sub

    Public Sub UpdateRestrictedFlag(bookVaultId As Integer, isPrivate As Boolean)
        _tree.SetValue(bookVaultId, "restricted", isPrivate)
    End Sub

    Public Function GetVaultCount() As Integer
        Return _tree.Count(images:=False)
    End Function

    Public Function GetImagesCount() As Integer
        Return _tree.Count(images:=True)
    End Function

    ''' <summary>
    ''' Empties both tables and restarts the id sequence; the image files stay on disk.
    ''' </summary>
    Public Sub TruncateTables()
        _tree.Truncate()
    End Sub
#End Region
#Region " Files And Export "
    ''' <summary>
    ''' Removes the files, then the rows, of images directly in the vault; a blank resource path
    ''' throws before anything is deleted.
    ''' </summary>
    Public Sub DeleteListingImages(criteria As BookVaultCriteria, resourcePath As String)
        _tree.DeleteImages("parent_id", criteria.BookVaultId, resourcePath)
    End Sub

    ''' <summary>
    ''' One step per folder and per image: a vault with two subvaults and five exportable images
    ''' gives 3 + 5 = 8.
    ''' </summary>
    Public Function GetExportMax(args As ExportBookVaultArgs) As Integer
        Dim selection = _tree.SelectForExport(args.BookVaultId, args.IncludeRemoved, args.IncludeRestricted)
        Return selection.Folders.Count + selection.Images.Count
    End Function

    ''' <summary>
    ''' Selects again, then copies each image into its folder under ExportPath, overwriting files
    ''' already there.
    ''' </summary>
    Public Sub ExportBookVault(args As ExportBookVaultArgs)
        Dim selection = _tree.SelectForExport(args.BookVaultId, args.IncludeRemoved, args.IncludeRestricted)
        ArchiveTree.Export(selection, New UtilitiesProcessor(ConnectionString).GetGlobalOption("resource_path"), args.ExportPath)
    End Sub
#End Region
End Class
