' Supplies marital-status lookup items by delegating to a DeathRecordsProcessor that is created on
' first use.
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Processors

Public Class DeathRecordsService

#Region " Fields "

	Private _deathRecordsProcessor As Lazy(Of DeathRecordsProcessor)

#End Region

#Region " Constructors "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub New()
		_InitializeProcessors()
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Sub _InitializeProcessors()
		_deathRecordsProcessor = New Lazy(Of DeathRecordsProcessor)(Function() _LoadDeathRecordsProcessor())
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadDeathRecordsProcessor() As DeathRecordsProcessor
		' This service has no connection-string constructor, so the processor is always built with
		' its parameterless constructor.
		Return New DeathRecordsProcessor
	End Function

#End Region

#Region " Death Records "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetMaritalStatusTypes() As List(Of StandardComboBoxItem)

		' Each call asks the processor again; this service keeps no copy of the returned list.
		Return _deathRecordsProcessor.Value.GetMaritalStatusTypes()

	End Function

#End Region

End Class
