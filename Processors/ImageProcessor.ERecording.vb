Imports System.IO
Imports BitMiracle.LibTiff.Classic

Partial Public Class ImageProcessor
#Region " ERecording "
    ' Every page in black and white, CCITT group 4, as "(name)_g4(ext)" beside the file; Nothing for no TIFF.
    Public Function ConvertTifToG4(tifFile As String) As String
        ' "scan.tif" gives "scan_g4.tif", with the extension kept after the suffix.
        Dim g4File As String = Path.ChangeExtension(tifFile, Nothing) & "_g4" & Path.GetExtension(tifFile)
        Dim read As Boolean
        ' When the source cannot be opened, target stays Nothing, the loop runs zero times, read
        ' stays False, and the method returns Nothing.
        Using source = Tiff.Open(tifFile, "r"), target = If(source Is Nothing, Nothing, Tiff.Open(g4File, "w"))
            For page As Short = 0 To If(source?.NumberOfDirectories(), 0S) - 1S
                source.SetDirectory(page)
                Dim width As Integer = source.GetField(TiffTag.IMAGEWIDTH)(0).ToInt(), height As Integer = source.GetField(TiffTag.IMAGELENGTH)(0).ToInt()
                Dim raster(width * height - 1) As Integer
                read = source.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT)
                ' A failed page read stops the loop with read False. Because this happens inside
                ' the Using, the partial output is closed before it is deleted below.
                If Not read Then Exit For
                For Each field In {(TiffTag.IMAGEWIDTH, CObj(width)), (TiffTag.IMAGELENGTH, height), (TiffTag.BITSPERSAMPLE, 1), (TiffTag.COMPRESSION, Compression.CCITTFAX4),
                        (TiffTag.PHOTOMETRIC, Photometric.MINISWHITE), (TiffTag.ROWSPERSTRIP, height)}
                    target.SetField(field.Item1, field.Item2)
                Next
                For Each tag In {TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT}.Where(Function(t) source.GetField(t) IsNot Nothing)
                    target.SetField(tag, source.GetField(tag)(0).Value)
                Next
                For row As Integer = 0 To height - 1
                    ' Packs one bit per pixel, so a width of 1700 needs (1700+7)\8 = 213 bytes per
                    ' row.
                    Dim line((width + 7) \ 8 - 1) As Byte
                    For x As Integer = 0 To width - 1
                        Dim pixel As Integer = raster(row * width + x)
                        ' The 299/587/114 weights give brightness times 1000. A grey of 100 scores
                        ' 100000, below 128000, so it becomes black. For x = 10 this sets bit &H20
                        ' of byte 1; under MINISWHITE a set bit means black.
                        If Tiff.GetR(pixel) * 299 + Tiff.GetG(pixel) * 587 + Tiff.GetB(pixel) * 114 < 128000 Then line(x \ 8) = line(x \ 8) Or CByte(&H80 >> (x Mod 8))
                    Next
                    target.WriteScanline(line, row)
                Next
                target.WriteDirectory()
            Next
        End Using
        If read Then Return g4File
        ' Reached after the Using has closed both files. File.Delete does not throw for a missing
        ' file.
        File.Delete(g4File)
        Return Nothing
    End Function
#End Region
End Class
