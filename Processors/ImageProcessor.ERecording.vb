Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports DocuProCommon.POCO

Partial Public Class ImageProcessor
#Region " ERecording "
    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        Using context = CreateContext()
            Return context.Images.Where(Function(i) i.DocumentId = documentId).OrderBy(Function(i) i.PageNumber).
                Select(Function(i) New ImageInfo With {.ImageId = i.ImageId, .DocumentId = i.DocumentId, .PageNumber = i.PageNumber, .FilePath = i.FilePath}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Writes every page again as black and white (dark below half brightness) with CCITT group 4
    ''' compression, beside the file as "(name)_g4(extension)"; returns that path, or Nothing when
    ''' the file can't be read as a TIFF.
    ''' </summary>
    Public Function ConvertTifToG4(tifFile As String) As String
        Dim g4File As String = Path.Combine(Path.GetDirectoryName(tifFile), Path.GetFileNameWithoutExtension(tifFile) & "_g4" & Path.GetExtension(tifFile))
        Using source As Tiff = Tiff.Open(tifFile, "r")
            If source Is Nothing Then Return Nothing
            Dim read As Boolean = True
            Using target As Tiff = Tiff.Open(g4File, "w")
                Dim pages As Short = source.NumberOfDirectories()
                For page As Short = 0 To pages - 1S
                    source.SetDirectory(page)
                    Dim width As Integer = source.GetField(TiffTag.IMAGEWIDTH)(0).ToInt(), height As Integer = source.GetField(TiffTag.IMAGELENGTH)(0).ToInt()
                    Dim raster(width * height - 1) As Integer
                    read = source.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT)
                    If Not read Then Exit For
                    For Each field In {(TiffTag.SUBFILETYPE, CObj(FileType.PAGE)), (TiffTag.IMAGEWIDTH, width), (TiffTag.IMAGELENGTH, height), (TiffTag.BITSPERSAMPLE, 1),
                            (TiffTag.SAMPLESPERPIXEL, 1), (TiffTag.COMPRESSION, Compression.CCITTFAX4), (TiffTag.PHOTOMETRIC, Photometric.MINISWHITE), (TiffTag.ROWSPERSTRIP, height)}
                        target.SetField(field.Item1, field.Item2)
                    Next
                    target.SetField(TiffTag.PAGENUMBER, page, pages)
                    For Each tag In {TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT}
                        If source.GetField(tag) IsNot Nothing Then target.SetField(tag, source.GetField(tag)(0).Value)
                    Next
                    For row As Integer = 0 To height - 1
                        Dim line((width + 7) \ 8 - 1) As Byte
                        For x As Integer = 0 To width - 1
                            Dim pixel As Integer = raster(row * width + x)
                            If Tiff.GetR(pixel) * 299 + Tiff.GetG(pixel) * 587 + Tiff.GetB(pixel) * 114 < 128000 Then line(x \ 8) = line(x \ 8) Or CByte(&H80 >> (x Mod 8))
                        Next
                        target.WriteScanline(line, row)
                    Next
                    target.WriteDirectory()
                Next
            End Using
            If read Then Return g4File
        End Using
        File.Delete(g4File)
        Return Nothing
    End Function
#End Region
End Class
