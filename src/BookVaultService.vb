' Front for book-vault operations that hands every call to a BookVaultProcessor; one call also
' uses a UtilitiesProcessor. Both processors sit in Lazy wrappers, so neither is constructed until
' a method first needs it, and the same instance then serves every later call on this service.
' Both loaders share the connection string chosen at construction. When it is left blank, each
' processor is built with its own parameterless constructor.
Imports DocuProCommon
Imports DocuProCommon.Arguments
Imports DocuProCommon.POCO
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports Processors

Public Class BookVaultService

#Region " Fields "

	''' <summary>
	''' Built on the first read of Value and kept for the life of the service. In the default Lazy
	''' mode, concurrent first calls still yield one instance, and an exception thrown during
	''' construction is cached and rethrown on later reads.
	''' </summary>
	Private _bookVaultProcessor As Lazy(Of BookVaultProcessor)
	Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)

	''' <summary>
	''' Stays empty unless the one-argument constructor sets it; only the loader functions below
	''' read it.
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
		_bookVaultProcessor = New Lazy(Of BookVaultProcessor)(Function() _LoadBookVaultProcessor())
		_utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadBookVaultProcessor() As BookVaultProcessor
		' Null, empty and whitespace-only values such as "  " all fall to the parameterless
		' constructor; only a string with visible characters is forwarded.
		If String.IsNullOrWhiteSpace(_connectionString) Then
			Return New BookVaultProcessor
		Else
			Return New BookVaultProcessor(_connectionString)
		End If
	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
		If String.IsNullOrWhiteSpace(_connectionString) Then
			Return New UtilitiesProcessor
		Else
			Return New UtilitiesProcessor(_connectionString)
		End If
	End Function

#End Region

#Region " Book Vault "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub ExportBookVault(ByVal args As ExportBookVaultArgs)

		_bookVaultProcessor.Value.ExportBookVault(args)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetParentId(ByVal bookVaultId As Integer) As Integer?

		Return _bookVaultProcessor.Value.GetParentId(bookVaultId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub SaveVault(ByRef vaultEntity As BookVaultEntity)

		_bookVaultProcessor.Value.SaveVault(vaultEntity)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub SaveImage(ByRef imageEntity As BookVaultImageEntity)

		_bookVaultProcessor.Value.SaveImage(imageEntity)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub UpdateRemovedFlag(ByVal bookVaultID As Integer, ByVal removed As Boolean)

		_bookVaultProcessor.Value.UpdateRemovedFlag(bookVaultID, removed)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub UpdateRestrictedFlag(ByVal bookVaultId As Integer, ByVal isPrivate As Boolean)

		_bookVaultProcessor.Value.UpdateRestrictedFlag(bookVaultId, isPrivate)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub UpdateBookVaultItemName(bookVaultID As Integer, name As String)

		_bookVaultProcessor.Value.UpdateBookVaultItemName(bookVaultID, name)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub DeleteListingImages(criteria As BookVaultCriteria)

		' This is the only method that touches the utilities processor, so it is the one that
		' causes it to be constructed. The "resource_path" global option is read again on every
		' call and handed to the processor as the folder.
		Dim folder = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
		_bookVaultProcessor.Value.DeleteListingImages(criteria, folder)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetVaultCount() As Integer

		Return _bookVaultProcessor.Value.GetVaultCount()

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetExportMax(exportBookVaultArgs As ExportBookVaultArgs) As Integer

		Return _bookVaultProcessor.Value.GetExportMax(exportBookVaultArgs)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetImagesCount() As Integer

		Return _bookVaultProcessor.Value.GetImagesCount()

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function HasActiveChildren(bookVaultId As Integer) As Boolean

		Return _bookVaultProcessor.Value.HasActiveChildren(bookVaultId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function IsNameUsed(parentID As Integer?, bookVaultID As Integer, nameToCheck As String) As Boolean

		Return _bookVaultProcessor.Value.IsNameUsed(parentID, bookVaultID, nameToCheck)

	End Function

#End Region

#Region " Script Support "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub TruncateTables()

		_bookVaultProcessor.Value.TruncateTables()

	End Sub

#End Region

End Class
