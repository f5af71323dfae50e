Imports System.IO

''' <summary>
''' File work that the historical index and the book vault share: both are trees of named items
''' whose images are files under the resource_path folder, exported as one folder per item.
''' </summary>
Friend Module ArchiveFiles
    ''' <summary>The name as a file or folder name: characters that no file name takes become "_".</summary>
    Friend Function SafeName(name As String) As String
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        Return New String(If(name, String.Empty).Trim().Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
    End Function

    Friend Sub DeleteImageFile(resourcePath As String, fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then Return
        Dim fullName As String = Path.Combine(If(resourcePath, String.Empty), fileName)
        If File.Exists(fullName) Then File.Delete(fullName)
    End Sub

    ''' <summary>
    ''' Renames the image file to the item's name (same folder, same extension) and returns the new
    ''' file name relative to the resource path; a file that is missing keeps its old name.
    ''' </summary>
    Friend Function RenameImageFile(resourcePath As String, fileName As String, name As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then Return fileName
        Dim target As String = Path.Combine(If(Path.GetDirectoryName(fileName), String.Empty), SafeName(name) & Path.GetExtension(fileName))
        Dim source As String = Path.Combine(resourcePath, fileName)
        If target = fileName OrElse Not File.Exists(source) Then Return fileName
        File.Move(source, Path.Combine(resourcePath, target))
        Return target
    End Function

    ''' <summary>
    ''' The export folder of each item in the branch under rootId (the top items when Nothing),
    ''' relative to the export folder. Items left out of nodes leave their whole branch out.
    ''' </summary>
    Friend Function MapFolders(nodes As IEnumerable(Of (Id As Integer, ParentId As Integer?, Name As String)), rootId As Integer?) As Dictionary(Of Integer, String)
        Dim folders As New Dictionary(Of Integer, String)
        Dim children = nodes.ToLookup(Function(n) n.ParentId.GetValueOrDefault(-1))
        Dim pending As New Queue(Of (Id As Integer, Folder As String))
        Dim tops = If(rootId.HasValue, nodes.Where(Function(n) n.Id = rootId.Value), children(-1))
        For Each node In tops
            pending.Enqueue((node.Id, SafeName(node.Name)))
        Next
        While pending.Count > 0
            Dim current = pending.Dequeue()
            folders(current.Id) = current.Folder
            For Each child In children(current.Id)
                pending.Enqueue((child.Id, Path.Combine(current.Folder, SafeName(child.Name))))
            Next
        End While
        Return folders
    End Function

    ''' <summary>Makes the folders and copies each image into its item's folder; returns the files written, relative to the export folder.</summary>
    Friend Function ExportFiles(folders As Dictionary(Of Integer, String), images As IEnumerable(Of (ParentId As Integer, FileName As String)), resourcePath As String, exportPath As String) As List(Of String)
        Dim written As New List(Of String)
        For Each folder In folders.Values
            Directory.CreateDirectory(Path.Combine(exportPath, folder))
        Next
        For Each image In images.Where(Function(i) folders.ContainsKey(i.ParentId) AndAlso Not String.IsNullOrWhiteSpace(i.FileName))
            Dim relative As String = Path.Combine(folders(image.ParentId), Path.GetFileName(image.FileName))
            File.Copy(Path.Combine(resourcePath, image.FileName), Path.Combine(exportPath, relative), True)
            written.Add(relative)
        Next
        Return written
    End Function
End Module
