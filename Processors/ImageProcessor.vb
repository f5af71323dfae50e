Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports Docnet.Core
Imports Docnet.Core.Models
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

''' <summary>Image records of documents (one page each, under the resource_path option), and PDF to TIFF.</summary>
Partial Public Class ImageProcessor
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
    ' Pages are rendered at 200 dots per inch; a PDF measures in points of 1/72 inch.
    Private Const _tiffDpi As Integer = 200
#End Region
#Region " Image Records "
    Public Sub AddImageEntity(imageEntityToAdd As ImageEntity)
        Using context = CreateContext()
            context.Images.Add(imageEntityToAdd)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        ' The option is read once for the whole document rather than once per page.
        Dim resourcePath As String = _ResourcePath()
        Return GetImageEntitiesForDocument(documentId).Select(Function(i) New ImageInfo With {.ImageId = i.ImageId, .PageNumber = i.PageNumber,
            .IsPrivate = i.IsPrivate, .FullPath = FullPath(resourcePath, i)}).ToList()
    End Function

    Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)
        Using context = CreateContext()
            ' Sorting by page number gives both info methods their page order.
            Return context.Images.Where(Function(i) i.DocumentId = documentId).OrderBy(Function(i) i.PageNumber).ToList()
        End Using
    End Function

    Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of PrintImageInfo)
        Dim resourcePath As String = _ResourcePath()
        Return GetImageEntitiesForDocument(documentId).Select(Function(i) New PrintImageInfo With {.PageNumber = i.PageNumber,
            .IsPrivate = i.IsPrivate, .FullPath = FullPath(resourcePath, i)}).ToList()
    End Function

    Public Sub UpdateImage(currentImage As ImageEntity)
        Using context = CreateContext()
            context.Images.Update(currentImage)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)
        Using context = CreateContext()
            ' ExecuteUpdate writes both columns at once, without loading or tracking the image.
            context.Images.Where(Function(i) i.ImageId = imageId).ExecuteUpdate(Sub(s) s.SetProperty(Function(i) i.RelativePath, relativePath).SetProperty(Function(i) i.FileName, fileName))
        End Using
    End Sub

    Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)
        Using context = CreateContext()
            ' Now is cast to Date? so the value has the same type as the nullable LastModifiedDate
            ' property.
            context.Images.Where(Function(i) i.DocumentId = documentId AndAlso i.PageNumber = pageNumber).ExecuteUpdate(Sub(s) s.SetProperty(Function(i) i.LastModifiedDate, CType(Now, Date?)))
        End Using
    End Sub

    Public Function GetImagesByPath(path As String) As List(Of PathCorrectionImage)
        Using context = CreateContext()
            ' Matches every image whose relative path begins with the given text, so "A\B" also
            ' matches "A\BC\".
            Return context.Images.Where(Function(i) i.RelativePath.StartsWith(path)).OrderBy(Function(i) i.DocumentId).ThenBy(Function(i) i.PageNumber).
                Select(Function(i) New PathCorrectionImage With {.ImageId = i.ImageId, .DocumentId = i.DocumentId, .RelativePath = i.RelativePath, .FileName = i.FileName}).ToList()
        End Using
    End Function

    Public Function GetImageTypeEntities() As List(Of ImageTypeEntity)
        Using context = CreateContext()
            Return context.ImageTypes.OrderBy(Function(t) t.ImageTypeId).ToList()
        End Using
    End Function
#End Region
#Region " Conversion "
    ' PDFium (Docnet.Core) renders the pages; LibTiff.NET writes them as one LZW RGB TIFF, replacing any old file.
    Public Sub ConvertPDFToTiff(sourceFilePath As String, outputFilePath As String)
        If Not File.Exists(sourceFilePath) Then Throw New FileNotFoundException("The PDF to convert does not exist.", sourceFilePath)
        ' The scale of 200/72, about 2.78, turns points into pixels. A letter page of 612 x 792
        ' points renders at about 1700 x 2200.
        Using reader = DocLib.Instance.GetDocReader(sourceFilePath, New PageDimensions(_tiffDpi / 72.0))
            Dim pageCount As Integer = reader.GetPageCount()
            Using tiff As Tiff = Tiff.Open(outputFilePath, "w")
                ' Tiff.Open returns Nothing when it cannot create the file, so that case is turned
                ' into an exception here.
                If tiff Is Nothing Then Throw New IOException($"The TIFF file {outputFilePath} cannot be written.")
                For pageIndex As Integer = 0 To pageCount - 1
                    Using page = reader.GetPageReader(pageIndex)
                        _WriteTiffPage(tiff, page.GetImage(), page.GetPageWidth(), page.GetPageHeight(), pageIndex, pageCount)
                    End Using
                Next
            End Using
        End Using
    End Sub
#End Region
#Region " Private Methods "
    Private Shared Sub _WriteTiffPage(tiff As Tiff, bgra As Byte(), width As Integer, height As Integer, pageIndex As Integer, pageCount As Integer)
        tiff.SetField(TiffTag.IMAGEWIDTH, width)
        tiff.SetField(TiffTag.IMAGELENGTH, height)
        tiff.SetField(TiffTag.SAMPLESPERPIXEL, 3)
        tiff.SetField(TiffTag.BITSPERSAMPLE, 8)
        tiff.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
        tiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
        tiff.SetField(TiffTag.COMPRESSION, Compression.LZW)
        tiff.SetField(TiffTag.ROWSPERSTRIP, height)
        tiff.SetField(TiffTag.XRESOLUTION, CSng(_tiffDpi))
        tiff.SetField(TiffTag.YRESOLUTION, CSng(_tiffDpi))
        tiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
        tiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
        ' Each page records its zero-based index and the total count, for example 0 of 3, 1 of 3
        ' and 2 of 3.
        tiff.SetField(TiffTag.PAGENUMBER, pageIndex, pageCount)
        ' One row buffer of three bytes per pixel is reused for every scanline.
        Dim row(width * 3 - 1) As Byte
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                ' PDFium leaves the paper transparent: lay each pixel over white.
                Dim source As Integer = (y * width + x) * 4
                Dim alpha As Integer = bgra(source + 3)
                For channel As Integer = 0 To 2
                    ' Channel 0 reads offset 2 (red), 1 reads G and 2 reads B, turning BGRA into
                    ' RGB. Alpha 0 gives 255 (white), and alpha 255 keeps the colour. Black at
                    ' alpha 128 gives (0 + 255*127)\255 = 127.
                    row(x * 3 + channel) = CByte((bgra(source + 2 - channel) * alpha + 255 * (255 - alpha)) \ 255)
                Next
            Next
            tiff.WriteScanline(row, y)
        Next
        ' Closing the directory ends this page, so the next call starts a new one in the same
        ' file.
        tiff.WriteDirectory()
    End Sub

    Private Function _ResourcePath() As String
        ' Looks up resource_path through a fresh UtilitiesProcessor that uses the same connection
        ' string.
        Return New UtilitiesProcessor(ConnectionString).GetGlobalOption("resource_path")
    End Function

    Friend Shared Function FullPath(resourcePath As String, image As ImageEntity) As String
        ' Null parts become empty strings, which Path.Combine skips, so a missing relative path
        ' gives resource path plus file name.
        Return Path.Combine(If(resourcePath, String.Empty), If(image.RelativePath, String.Empty), If(image.FileName, String.Empty))
    End Function
#End Region
End Class
