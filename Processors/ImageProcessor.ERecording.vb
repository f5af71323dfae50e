Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports DocuProCommon.POCO

' The image members that eRecording calls.
Partial Public Class ImageProcessor
#Region " ERecording "
    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        Using context = CreateContext()
            Return context.Images.Where(Function(i) i.DocumentId = documentId).OrderBy(Function(i) i.PageNumber).
                Select(Function(i) New ImageInfo With {.ImageId = i.ImageId, .DocumentId = i.DocumentId, .PageNumber = i.PageNumber, .FilePath = i.FilePath}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Writes every page of the TIFF again as black and white with CCITT group 4 compression, beside
    ''' it as "(name)_g4(extension)", and returns that path; Nothing when the file can't be read as a
    ''' TIFF. Pages that are not black and white already are thresholded at half brightness.
    ''' </summary>
    Public Function ConvertTifToG4(tifFile As String) As String
        Dim g4File As String = Path.Combine(Path.GetDirectoryName(tifFile), Path.GetFileNameWithoutExtension(tifFile) & "_g4" & Path.GetExtension(tifFile))
        Try
            Using source As Tiff = Tiff.Open(tifFile, "r")
                If source Is Nothing Then Return Nothing
                Using target As Tiff = Tiff.Open(g4File, "w")
                    Dim pageCount As Integer = source.NumberOfDirectories()
                    For page As Short = 0 To CShort(pageCount - 1)
                        source.SetDirectory(page)
                        _WriteG4Page(source, target, page, pageCount)
                    Next
                End Using
            End Using
            Return g4File
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            If File.Exists(g4File) Then File.Delete(g4File)
            Return Nothing
        End Try
    End Function
#End Region
#Region " Private Methods "
    Private Shared Sub _WriteG4Page(source As Tiff, target As Tiff, page As Short, pageCount As Integer)
        Dim width As Integer = source.GetField(TiffTag.IMAGEWIDTH)(0).ToInt()
        Dim height As Integer = source.GetField(TiffTag.IMAGELENGTH)(0).ToInt()
        Dim bits As Integer = If(source.GetField(TiffTag.BITSPERSAMPLE)?(0).ToInt(), 1)
        Dim samples As Integer = If(source.GetField(TiffTag.SAMPLESPERPIXEL)?(0).ToInt(), 1)
        Dim photometric As Photometric = If(source.GetField(TiffTag.PHOTOMETRIC) Is Nothing, Photometric.MINISWHITE, CType(source.GetField(TiffTag.PHOTOMETRIC)(0).ToInt(), Photometric))
        Dim rows As New List(Of Byte())
        Dim rowSize As Integer = (width + 7) \ 8
        If bits = 1 AndAlso samples = 1 AndAlso (photometric = Photometric.MINISWHITE OrElse photometric = Photometric.MINISBLACK) Then
            For row As Integer = 0 To height - 1
                Dim line(source.ScanlineSize() - 1) As Byte
                If Not source.ReadScanline(line, row) Then Throw New IOException("A scanline could not be read.")
                rows.Add(line)
            Next
        Else
            Dim raster(width * height - 1) As Integer
            If Not source.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT) Then Throw New IOException("The page could not be read.")
            photometric = Photometric.MINISWHITE
            For row As Integer = 0 To height - 1
                Dim line(rowSize - 1) As Byte
                For x As Integer = 0 To width - 1
                    Dim pixel As Integer = raster(row * width + x)
                    If Tiff.GetR(pixel) * 299 + Tiff.GetG(pixel) * 587 + Tiff.GetB(pixel) * 114 < 128000 Then line(x \ 8) = line(x \ 8) Or CByte(&H80 >> (x Mod 8))
                Next
                rows.Add(line)
            Next
        End If
        target.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
        target.SetField(TiffTag.PAGENUMBER, page, pageCount)
        target.SetField(TiffTag.IMAGEWIDTH, width)
        target.SetField(TiffTag.IMAGELENGTH, height)
        target.SetField(TiffTag.BITSPERSAMPLE, 1)
        target.SetField(TiffTag.SAMPLESPERPIXEL, 1)
        target.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4)
        target.SetField(TiffTag.PHOTOMETRIC, photometric)
        target.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB)
        target.SetField(TiffTag.ROWSPERSTRIP, height)
        For Each tag In {TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT}
            Dim value = source.GetField(tag)
            If value IsNot Nothing Then target.SetField(tag, value(0).Value)
        Next
        For row As Integer = 0 To height - 1
            target.WriteScanline(rows(row), row)
        Next
        target.WriteDirectory()
    End Sub
#End Region
End Class
