' Front for electronic-recording work that mostly forwards calls to one lazily created
' ERecordingProcessor, though two methods do real work first. Writing G2G images to the response
' folder first gathers a document's images through an ImageProcessor and reads two stored options.
' The processor then does the writing. Processing G2G packages checks its arguments, converts each
' TIFF in every submission package folder to G4 and moves the converted files into a per-package
' archive folder. Only after that does it hand the arguments to the processor. The connection
' string set at construction feeds the lazy loader and the helper processors built for the
' image-writing call.
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Entities
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports Processors
Imports System.IO

Public Class ERecordingService

#Region " Fields "

	Private _eRecordingProcessor As Lazy(Of ERecordingProcessor)

	''' <summary>
	''' Stays empty unless the one-argument constructor sets it. Besides the lazy loader,
	''' WriteG2GImagesToResponseFolder passes it straight to the helper processors it creates.
	''' </summary>
	Private ReadOnly _connectionString As String = String.Empty

#End Region

#Region " Constructors "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub New()
		_InitializeProcessors()
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub New(ByVal connectionString As String)
		_connectionString = connectionString
		_InitializeProcessors()
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Sub _InitializeProcessors()
		_eRecordingProcessor = New Lazy(Of ERecordingProcessor)(Function() _LoadERecordingProcessor())
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadERecordingProcessor() As ERecordingProcessor
		If String.IsNullOrWhiteSpace(_connectionString) Then
			Return New ERecordingProcessor
		Else
			Return New ERecordingProcessor(_connectionString)
		End If
	End Function

#End Region

#Region " ERecording "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub CleanupG2GERecordingArchiveFiles(daysToKeepFiles As Integer, archivedSubmissionFolder As String, responseFolder As String)

		' The retention days and both folders are passed unchanged; the processor decides which
		' files count as old enough to remove.
		_eRecordingProcessor.Value.CleanupG2GERecordingArchiveFiles(daysToKeepFiles, archivedSubmissionFolder, responseFolder)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub WriteG2GImagesToResponseFolder(documentId As Integer, instrumentCode As String, vendorCode As String)
		' These helpers are created fresh on each call with the connection-string constructor,
		' even when the field is empty, rather than going through the blank check used by the lazy
		' loader.
		Dim utility As New UtilitiesProcessor(_connectionString)
		Dim imageProcessor As New ImageProcessor(_connectionString)
		Dim images = imageProcessor.GetImagesByDocumentId(documentId)
		' The resource path and the G2G response folder are read as options through
		' OptionCriteria. They are passed, together with the document's images, to the processor
		' in that order.
		Dim resourcePath = utility.GetOption(New OptionCriteria("resource_path"))
		Dim eRecordingResponseFolder = utility.GetOption(New OptionCriteria("er_g2g_response_folder"))
		_eRecordingProcessor.Value.WriteG2GImagesToResponseFolder(images, resourcePath, eRecordingResponseFolder, instrumentCode, vendorCode)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function DeleteERejectionReason(eRejectionReasonId As Integer) As DeleteModelThatCanBeMadeInactiveResult

		Return _eRecordingProcessor.Value.DeleteERejectionReason(eRejectionReasonId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function DeleteEVendor(eVendorID As Integer) As List(Of ValidationItem)

		Return _eRecordingProcessor.Value.DeleteEVendor(eVendorID)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of ERejectionReason)

		Return _eRecordingProcessor.Value.GetERejectionReasons(criteria)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetEVendorList() As List(Of EVendor)

		Return _eRecordingProcessor.Value.GetEVendorList()

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetEVendorName(vendorCode As String) As String

		Return _eRecordingProcessor.Value.GetEVendorName(vendorCode)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetStandardEVendorList() As List(Of StringValueComboBoxItem)

		Return _eRecordingProcessor.Value.GetStandardEVendorList()

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorID As Integer) As String

		Return _eRecordingProcessor.Value.GetUserAddedPagesForDocument(packageNumber, documentSequence, imageType, eVendorID)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function IsEVendorCodeValid(vendorCode As String) As Boolean

		Return _eRecordingProcessor.Value.IsEVendorCodeValid(vendorCode)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub ProcessG2GERecordingPackages(args As SubmitG2GPriaPackageArgs)

		' All five checks run before any folder is read or any file moved. EndpointAddress and
		' Binding are not used in this method; they are checked only for the processor call at the
		' end.
		Argument.IsNotNullOrWhiteSpace(args.SubmissionFolder, "Submission Folder")
		Argument.IsNotNullOrWhiteSpace(args.ArchiveFolder, "Archive Folder")
		Argument.IsNotNullOrWhiteSpace(args.ResponseFolder, "Response Folder")
		Argument.IsNotNull(args.EndpointAddress, "Endpoint Address")
		Argument.IsNotNull(args.Binding, "Binding")

		' Created with the parameterless constructor, independent of _connectionString.
		Dim imageProcessor As New ImageProcessor
		' Package folders are the immediate subdirectories of the submission folder, handled
		' oldest first by creation time.
		Dim directoryInfo As New DirectoryInfo(args.SubmissionFolder.Replace("/", "//"))
		For Each packageDirectory In directoryInfo.GetDirectories().OrderBy(Function(item) item.CreationTime)
			' The "*.tif*" pattern matches both .tif and .tiff files, again taken oldest first
			' within each package.
			For Each tifFileInfo In packageDirectory.GetFiles("*.tif*").OrderBy(Function(item) item.CreationTime)
				Dim tifFile = tifFileInfo.FullName
				' A blank result means no converted file was produced, and that source file is
				' then skipped without any archiving.
				Dim g4tifFile = imageProcessor.ConvertTifToG4(tifFile)
				If Not String.IsNullOrWhiteSpace(g4tifFile) Then
					Dim g4FileInfo As New FileInfo(g4tifFile)
					Dim archivedPackagesFolder = Path.Combine(args.ArchiveFolder, packageDirectory.Name)
					' CreateDirectory does nothing when the folder already exists, so every
					' converted file of one package lands in the same ArchiveFolder subfolder
					' named after the package.
					Directory.CreateDirectory(archivedPackagesFolder)
					Dim archivedFilePath = Path.Combine(archivedPackagesFolder, g4FileInfo.Name)
					Dim counter = 1
					' File.Move fails when the target exists, so a suffix is added until the name
					' is free. Each step edits the previous candidate, so for C:\arch\pkg\a.tif
					' with source extension .tif the tries are a.tif, a_1.tif, then a_1_2.tif.
					While File.Exists(archivedFilePath)
						archivedFilePath = $"{archivedFilePath.Replace(tifFileInfo.Extension, String.Empty)}_{counter}{tifFileInfo.Extension}"
						counter += 1
					End While
					' Only the converted file is moved here; this method leaves the source TIFF
					' where it was in the submission folder.
					File.Move(g4tifFile, archivedFilePath)
				End If
			Next
		Next
		' This runs after every package has been walked, so the processor is called once per call
		' whether or not any file was archived.
		_eRecordingProcessor.Value.ProcessG2GERecordingPackages(args)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)

		' ignoreNewPackages is passed through untouched; what it filters is decided in the
		' processor.
		_eRecordingProcessor.Value.RemovePackageImages(ePackageNumber, ignoreNewPackages)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function SaveERejectionReason(reason As ERejectionReason, doValidation As Boolean) As List(Of ValidationItem)

		Return _eRecordingProcessor.Value.SaveERejectionReason(reason, doValidation)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub AddEPackageRejection(eRejection As EPackageRejectionEntity)

		_eRecordingProcessor.Value.AddEPackageRejection(eRejection)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function SaveEVendor(eVendorEntity As EVendor, doValidation As Boolean) As List(Of ValidationItem)

		Return _eRecordingProcessor.Value.SaveEVendor(eVendorEntity, doValidation)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetRejectionCount(priorPackageNumber As String) As Integer

		Return _eRecordingProcessor.Value.GetRejectionCount(priorPackageNumber)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetPriorPackageListing(priorPackageNumber As String) As List(Of PriorPackage)

		Return _eRecordingProcessor.Value.GetPriorPackageListing(priorPackageNumber)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub UpdatePackageStatus(ePackageID As Integer, statusId As Integer)

		_eRecordingProcessor.Value.UpdatePackageStatus(ePackageID, statusId)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer

		Return _eRecordingProcessor.Value.GetPendingTaskCount(workflowTaskId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetRejectedByUser(ePackageId As Integer) As String

		Return _eRecordingProcessor.Value.GetRejectedByUser(ePackageId)

	End Function

#End Region

End Class
