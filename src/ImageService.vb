' Exposes image operations by forwarding each call to one ImageProcessor, which is held in a Lazy
' and built on the first call that reads its Value. The optional connection string given to the
' constructor decides which ImageProcessor constructor the factory uses, and a blank one selects
' the parameterless form. No method adds logic of its own, so argument handling, storage and file
' work all happen inside the processor.
Imports DocuProCommon
Imports Processors
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Entities
Imports System.Collections.Generic
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports System.ServiceModel


Public Class ImageService

    Private _imageProcessor As Lazy(Of ImageProcessor)
    ''' <summary>
    ''' Read only by _LoadImageProcessor, which runs once, on the first Value read after
    ''' construction.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New()

        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New(ByVal connectionString As String)

        _connectionString = connectionString
        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Sub _InitializeProcessors()

        ' Stores just the factory, so a failure to build the processor surfaces on the first
        ' method call rather than in the constructor.
        _imageProcessor = New Lazy(Of ImageProcessor)(Function() _LoadImageProcessor())

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadImageProcessor() As ImageProcessor

        ' Nothing, empty and whitespace-only strings all take this branch; any other text is
        ' passed on as given.
        If String.IsNullOrWhiteSpace(_connectionString) = True Then

            Return New ImageProcessor()

        End If

        Return New ImageProcessor(_connectionString)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddImageEntity(imageEntityToAdd As ImageEntity)

        _imageProcessor.Value.AddImageEntity(imageEntityToAdd)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub ConvertPDFToTiff(sourceFilePath As String, outputFilePath As String)

        ' Both paths are passed straight through; this layer does not check that the source exists
        ' or that the output location is writable.
        _imageProcessor.Value.ConvertPDFToTiff(sourceFilePath, outputFilePath)

    End Sub


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetImagesByDocumentId(documentId As Integer) As System.Collections.Generic.List(Of POCO.ImageInfo)

        Return _imageProcessor.Value.GetImagesByDocumentId(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)

        Return _imageProcessor.Value.GetImageEntitiesForDocument(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of POCO.PrintImageInfo)

        Return _imageProcessor.Value.GetPrintImageInfosForDocument(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateImage(currentImage As ImageEntity)

        _imageProcessor.Value.UpdateImage(currentImage)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)

        ' The relative path and file name are passed as two separate values and are not combined
        ' or checked here.
        _imageProcessor.Value.UpdateImageFileAndPath(imageId, relativePath, fileName)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)

        ' The image is identified by document id and page number rather than by an image id.
        _imageProcessor.Value.UpdateLastModifiedDateToNow(documentId, pageNumber)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetImagesByPath(path As String) As List(Of POCO.PathCorrectionImage)

        Return _imageProcessor.Value.GetImagesByPath(path)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetImageTypeEntities() As List(Of ImageTypeEntity)

        Return _imageProcessor.Value.GetImageTypeEntities()

    End Function

End Class
