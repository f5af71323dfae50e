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
        ' resource_path is set so FullPath can be built below.
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = "/res"})
        _service.AddImageEntity(New ImageEntity With {.DocumentId = 5, .PageNumber = 2, .RelativePath = "old", .FileName = "b.tif"})
        _service.AddImageEntity(New ImageEntity With {.DocumentId = 5, .PageNumber = 1, .RelativePath = "old", .FileName = "a.tif"})
        ' Page 2 was added first, yet entry 0 is page 1, so images come back in page order.
        Assert.Equal(Path.Combine("/res", "old", "a.tif"), _service.GetImagesByDocumentId(5)(0).FullPath)
        ' Index 1 is page 2, b.tif, which is moved to "new" as b2.tif.
        _service.UpdateImageFileAndPath(_service.GetImageEntitiesForDocument(5)(1).ImageId, "new", "b2.tif")
        Assert.Equal("b2.tif", _service.GetImagesByPath("new").Single().FileName)
        ' "Document" is expected to exist already as an image type.
        Assert.Contains(_service.GetImageTypeEntities(), Function(t) t.Name = "Document")
    End Sub

    <Fact>
    Public Sub ConvertPDFToTiff_EveryPageBecomesATiffPage()
        Dim pdf As String = Path.GetTempFileName()
        Dim tiffPath As String = pdf & ".tif"
        File.WriteAllBytes(pdf, _TwoPagePdf())
        _service.ConvertPDFToTiff(pdf, tiffPath)
        Using tiff As Tiff = Tiff.Open(tiffPath, "r")
            Assert.Equal(2, tiff.NumberOfDirectories())
            ' 2 inches at 200 dpi: the black square in the middle, the corner white.
            Dim row(400 * 3 - 1) As Byte
            For y As Integer = 0 To 200 ' LZW strips are read row after row
                tiff.ReadScanline(row, y)
            Next
            ' The square spans points 36 to 108, pixels 100 to 300 of 400, so pixel 200 is black
            ' and pixel 5 is white.
            Assert.Equal({0, 255}, {CInt(row(200 * 3)), CInt(row(5 * 3))})
        End Using
        File.Delete(pdf)
        File.Delete(tiffPath)
        ' After the files are deleted, converting a missing PDF throws FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() _service.ConvertPDFToTiff(pdf, tiffPath))
    End Sub

    Private Shared Function _TwoPagePdf() As Byte()
        ' Both pages share content stream object 5 and a 144 × 144 point media box.
        Dim page As String = "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 144 144] /Contents 5 0 R >>"
        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R 4 0 R] /Count 2 >>", page, page,
                       "<< /Length 25 >>" & vbLf & "stream" & vbLf & "0 0 0 rg 36 36 72 72 re f" & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim xref As New StringBuilder($"xref{vbLf}0 6{vbLf}0000000000 65535 f {vbLf}")
        For index As Integer = 0 To 4
            ' Each object's offset is taken before the object is appended, as ten digits, as the
            ' xref table needs.
            xref.Append($"{pdf.Length:D10} 00000 n {vbLf}")
            pdf.Append($"{index + 1} 0 obj{vbLf}{objects(index)}{vbLf}endobj{vbLf}")
        Next
        ' startxref gives pdf.Length before the xref text is added, which is where the xref table
        ' begins.
        pdf.Append($"{xref}trailer{vbLf}<< /Size 6 /Root 1 0 R >>{vbLf}startxref{vbLf}{pdf.Length}{vbLf}%%EOF")
        Return Encoding.ASCII.GetBytes(pdf.ToString())
    End Function
End Class
