Imports System.IO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

' What the historical index and the book vault share: a tree of named items (parent_id empty at
' the top) and their images, whose files lie under resource_path. Both tables draw their ids from
' "(id column)_seq", so an id names one row of either. Values go in as parameters.
Friend Class ArchiveTree
    Friend Class Row
        Public Property Id As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property FileName As String
    End Class

    Private ReadOnly _connectionString, _items, _images, _id As String

    Friend Sub New(connectionString As String, items As String, images As String, idColumn As String)
        _connectionString = connectionString
        _items = items
        _images = images
        _id = idColumn
    End Sub

#Region " Items "
    Friend Sub Save(entity As Object)
        Using context As New DocuProContext(_connectionString)
            ' Update adds an entity whose generated key is not set yet.
            context.Update(entity)
            context.SaveChanges()
        End Using
    End Sub

    Friend Function GetParentId(id As Integer) As Integer?
        Return _Query(Of Integer?)($"SELECT parent_id AS ""Value"" FROM {_Both()} WHERE id = {{0}}", id).FirstOrDefault()
    End Function

    ' Another item or image under the same parent with the name, in any case.
    Friend Function IsNameUsed(parentId As Integer?, id As Integer, name As String) As Boolean
        Return _Query(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM {_Both()} WHERE coalesce(parent_id, 0) = {{0}} AND id <> {{1}} AND lower(name) = lower(trim({{2}}))",
                                  parentId.GetValueOrDefault(), id, If(name, String.Empty)).Single() > 0
    End Function

    Friend Function HasActiveChildren(id As Integer) As Boolean
        Return _Query(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM {_Both()} WHERE parent_id = {{0}} AND NOT removed", id).Single() > 0
    End Function

    Friend Sub SetValue(id As Integer, column As String, value As Object)
        Dim changed As Integer = _Execute($"UPDATE {_items} SET {column} = {{0}} WHERE {_id} = {{1}}", value, id) +
                                 _Execute($"UPDATE {_images} SET {column} = {{0}} WHERE {_id} = {{1}}", value, id)
        If changed = 0 Then Throw New ArgumentException($"No item has the id {id}.", NameOf(id))
    End Sub

    Friend Function Count(images As Boolean) As Integer
        Return _Query(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM {If(images, _images, _items)}").Single()
    End Function

    ' Rows only; the files stay.
    Friend Sub Truncate()
        _Execute($"TRUNCATE {_items}, {_images}; ALTER SEQUENCE {_id}_seq RESTART")
    End Sub
#End Region
#Region " Image Files "
    ' The images whose column (the id, or parent_id) holds the value: files and rows.
    Friend Sub DeleteImages(column As String, value As Integer, resourcePath As String)
        _CheckFolder(resourcePath)
        For Each fileName In _Query(Of String)($"SELECT file_name AS ""Value"" FROM {_images} WHERE {column} = {{0}}", value)
            If Not String.IsNullOrWhiteSpace(fileName) Then File.Delete(Path.Combine(resourcePath, fileName))
        Next
        _Execute($"DELETE FROM {_images} WHERE {column} = {{0}}", value)
    End Sub

    ' Same folder and extension; a file that is missing keeps its old name.
    Friend Sub FixFileNames(parentId As Integer, resourcePath As String)
        _CheckFolder(resourcePath)
        For Each image In _Query(Of Row)($"SELECT {_id} AS id, parent_id, name, file_name FROM {_images} WHERE parent_id = {{0}}", parentId)
            If String.IsNullOrWhiteSpace(image.FileName) Then Continue For
            Dim target As String = Path.Combine(If(Path.GetDirectoryName(image.FileName), String.Empty), _SafeName(image.Name) & Path.GetExtension(image.FileName))
            Dim source As String = Path.Combine(resourcePath, image.FileName)
            If target = image.FileName OrElse Not File.Exists(source) Then Continue For
            File.Move(source, Path.Combine(resourcePath, target))
            _Execute($"UPDATE {_images} SET file_name = {{0}} WHERE {_id} = {{1}}", target, image.Id)
        Next
    End Sub
#End Region
#Region " Export "
    ' The folder of each item in the branch under rootId (all when Nothing), relative to the export
    ' folder, and their images. Removed and restricted rows stay out, with their branches, unless included.
    Friend Function SelectForExport(rootId As Integer?, includeRemoved As Boolean, includeRestricted As Boolean) As (Folders As Dictionary(Of Integer, String), Images As List(Of Row))
        Dim filter As String = "({0} OR NOT removed) AND ({1} OR NOT restricted)"
        Dim items = _Query(Of Row)($"SELECT {_id} AS id, parent_id, name, NULL::text AS file_name FROM {_items} WHERE {filter}", includeRemoved, includeRestricted)
        Dim children = items.ToLookup(Function(i) i.ParentId.GetValueOrDefault())
        Dim folders As New Dictionary(Of Integer, String)
        Dim add As Action(Of Row, String) = Sub(item, parentFolder)
            folders(item.Id) = Path.Combine(parentFolder, _SafeName(item.Name))
            For Each child In children(item.Id) : add(child, folders(item.Id)) : Next
        End Sub
        For Each top In If(rootId.HasValue, items.Where(Function(i) i.Id = rootId.Value), children(0))
            add(top, String.Empty)
        Next
        Dim images = _Query(Of Row)($"SELECT {_id} AS id, parent_id, name, file_name FROM {_images} WHERE {filter} ORDER BY page_number", includeRemoved, includeRestricted)
        Return (folders, images.Where(Function(i) folders.ContainsKey(i.ParentId.Value) AndAlso Not String.IsNullOrWhiteSpace(i.FileName)).ToList())
    End Function

    ' Returns the files written, relative to the export folder.
    Friend Shared Function Export(selection As (Folders As Dictionary(Of Integer, String), Images As List(Of Row)), resourcePath As String, exportPath As String) As List(Of String)
        _CheckFolder(resourcePath)
        Directory.CreateDirectory(exportPath)
        For Each folder In selection.Folders.Values
            Directory.CreateDirectory(Path.Combine(exportPath, folder))
        Next
        Dim written As New List(Of String)
        For Each image In selection.Images
            written.Add(Path.Combine(selection.Folders(image.ParentId.Value), Path.GetFileName(image.FileName)))
            File.Copy(Path.Combine(resourcePath, image.FileName), Path.Combine(exportPath, written.Last()), True)
        Next
        Return written
    End Function
#End Region
#Region " Private Methods "
    Private Function _Both() As String
        Return $"(SELECT {_id} AS id, parent_id, name, removed FROM {_items} UNION ALL SELECT {_id}, parent_id, name, removed FROM {_images}) AS t"
    End Function

    Private Function _Query(Of T)(sql As String, ParamArray values As Object()) As List(Of T)
        Using context As New DocuProContext(_connectionString)
            Return context.Database.SqlQueryRaw(Of T)(sql, values).AsEnumerable().ToList()
        End Using
    End Function

    Private Function _Execute(sql As String, ParamArray values As Object()) As Integer
        Using context As New DocuProContext(_connectionString)
            Return context.Database.ExecuteSqlRaw(sql, values)
        End Using
    End Function

    ' A blank resource path would make the image files relative to the working folder.
    Private Shared Sub _CheckFolder(resourcePath As String)
        If String.IsNullOrWhiteSpace(resourcePath) Then Throw New InvalidOperationException("The resource_path option is not set.")
    End Sub

    Private Shared Function _SafeName(name As String) As String
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        Return New String(If(name, String.Empty).Trim().Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
    End Function
#End Region
End Class
