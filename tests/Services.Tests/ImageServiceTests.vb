Imports System.IO
Imports System.Text
Imports BitMiracle.LibTiff.Classic
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Xunit

Public Class ImageServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ImageService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ImageService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub ImageRecords_AddGetUpdateAndFindByPath()
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = "/res"})
        _service.AddImageEntity(New ImageEntity With {.DocumentId = 5, .PageNumber = 2, .RelativePath = "old/2024", .FileName = "b.tif"})
        _service.AddImageEntity(New ImageEntity With {.DocumentId = 5, .PageNumber = 1, .RelativePath = "old/2024", .FileName = "a.tif", .IsPrivate = True})
        Dim images = _service.GetImageEntitiesForDocument(5)
        Assert.Equal({1, 2}, images.Select(Function(i) i.PageNumber))
        Assert.Equal(Path.Combine("/res", "old/2024", "a.tif"), _service.GetImagesByDocumentId(5)(0).FullPath)
        Assert.True(_service.GetPrintImageInfosForDocument(5)(0).IsPrivate)
        images(0).IsPrivate = False
        _service.UpdateImage(images(0))
        Assert.False(_service.GetImageEntitiesForDocument(5)(0).IsPrivate)
        Assert.Equal(2, _service.GetImagesByPath("old").Count)
        _service.UpdateImageFileAndPath(images(1).ImageId, "new/2024", "b2.tif")
        Assert.Equal("b2.tif", _service.GetImagesByPath("new").Single().FileName)
        _service.UpdateLastModifiedDateToNow(5, 2)
        Assert.NotNull(_service.GetImageEntitiesForDocument(5)(1).LastModifiedDate)
        Assert.Null(_service.GetImageEntitiesForDocument(5)(0).LastModifiedDate)
        Assert.Contains(_service.GetImageTypeEntities(), Function(t) t.Name = "Document")
    End Sub

    <Fact>
    Public Sub ConvertPDFToTiff_EveryPageBecomesATiffPage()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim pdf As String = Path.Combine(folder, "in.pdf")
        Dim tiffPath As String = Path.Combine(folder, "out.tif")
        File.WriteAllBytes(pdf, _TwoPagePdf())
        _service.ConvertPDFToTiff(pdf, tiffPath)
        Using tiff As Tiff = Tiff.Open(tiffPath, "r")
            Assert.Equal(2, tiff.NumberOfDirectories())
            Assert.Equal(400, tiff.GetField(TiffTag.IMAGEWIDTH)(0).ToInt())
            ' The filled square covers the middle of the page; its corner stays white paper.
            Dim row(400 * 3 - 1) As Byte
            ' A compressed strip is read row after row.
            For y As Integer = 0 To 200
                tiff.ReadScanline(row, y)
            Next
            Assert.Equal({0, 255}, {CInt(row(200 * 3)), CInt(row(5 * 3))})
        End Using
        Assert.Throws(Of FileNotFoundException)(Sub() _service.ConvertPDFToTiff(Path.Combine(folder, "missing.pdf"), tiffPath))
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>A PDF of two 2-inch pages, each with a black square in the middle.</summary>
    Private Shared Function _TwoPagePdf() As Byte()
        Dim content As String = "0 0 0 rg 36 36 72 72 re f"
        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R 4 0 R] /Count 2 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 144 144] /Contents 5 0 R >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 144 144] /Contents 5 0 R >>",
            $"<< /Length {content.Length} >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For index As Integer = 0 To objects.Length - 1
            offsets.Add(pdf.Length)
            pdf.Append($"{index + 1} 0 obj" & vbLf & objects(index) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        pdf.Append($"xref" & vbLf & $"0 {objects.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        offsets.ForEach(Sub(o) pdf.Append(o.ToString("D10") & " 00000 n " & vbLf))
        pdf.Append($"trailer" & vbLf & $"<< /Size {objects.Length + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return Encoding.ASCII.GetBytes(pdf.ToString())
    End Function
End Class
