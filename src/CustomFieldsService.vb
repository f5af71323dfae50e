' Exposes custom-field group maintenance and validation by passing each call unchanged to one
' lazily created CustomFieldsProcessor. Validation outcomes come back as lists of ValidationItem
' produced by the processor. The save method carries a flag about validation through to it. As in
' the other services, a blank connection string selects the processor's parameterless constructor.
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Criteria
Imports Processors

Public Class CustomFieldsService

#Region " Fields "

	Private _customFieldsProcessor As Lazy(Of CustomFieldsProcessor)

	''' <summary>
	''' Stays empty when the parameterless constructor is used, which makes the loader pick the
	''' processor's own default constructor.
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
		_customFieldsProcessor = New Lazy(Of CustomFieldsProcessor)(Function() _LoadCustomFieldsProcessor())
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadCustomFieldsProcessor() As CustomFieldsProcessor
		' Whitespace-only strings count as blank here, so "   " behaves exactly like having no
		' connection string at all.
		If String.IsNullOrWhiteSpace(_connectionString) Then
			Return New CustomFieldsProcessor
		Else
			Return New CustomFieldsProcessor(_connectionString)
		End If
	End Function

#End Region

#Region " Custom Fields "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function CanDeleteCustomField(customFieldId As Integer) As List(Of ValidationItem)

		Return _customFieldsProcessor.Value.CanDeleteCustomField(customFieldId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Sub DeleteCustomFieldGroup(fieldGroup As CustomFieldGroup)

		_customFieldsProcessor.Value.DeleteCustomFieldGroup(fieldGroup)

	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetCustomFieldsGroupList() As List(Of CustomFieldGroup)

		Return _customFieldsProcessor.Value.GetCustomFieldsGroupList()

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetFieldDataTypes(includeBlankFirstItem As Boolean) As List(Of StringValueComboBoxItem)

		Return _customFieldsProcessor.Value.GetFieldDataTypes(includeBlankFirstItem)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function SaveCustomFieldGroup(fieldGroup As CustomFieldGroup, doValidation As Boolean) As List(Of ValidationItem)

		Return _customFieldsProcessor.Value.SaveCustomFieldGroup(fieldGroup, doValidation)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function ValidateCustomField(customField As CustomField, otherFieldsList As List(Of String), otherSortList As List(Of Integer)) As List(Of ValidationItem)

		Return _customFieldsProcessor.Value.ValidateCustomField(customField, otherFieldsList, otherSortList)

	End Function

#End Region

End Class
