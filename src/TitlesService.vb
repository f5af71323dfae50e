' Wraps a TitlesProcessor and a UtilitiesProcessor, each held in a Lazy field that
' _InitializeProcessors sets up from either constructor and that is created only on first use.
' Each processor gets the stored connection string when it has text and uses its parameterless
' constructor otherwise. Most public members pass their arguments straight through and return the
' processor's result unchanged, and a few run Argument checks first. Only
' GetTitleMakesListFormSettingsInitializationInfo uses the utilities processor, combining four
' per-user option reads into a form settings object.
Imports System.Collections.Generic
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.POCO.Lookups

Public Class TitlesService

    ''' <summary>
    ''' The two Lazy fields are independent, so calls that only reach the titles processor never
    ''' construct the utilities processor, and the reverse also holds. In the default thread-safe
    ''' mode, a factory exception is cached and rethrown on every later Value access.
    ''' </summary>
    Private _titlesProcessor As Lazy(Of Processors.TitlesProcessor)
    Private _utilitiesProcessor As Lazy(Of Processors.UtilitiesProcessor)

    ''' <summary>
    ''' Starts as String.Empty, so the parameterless constructor leaves a value that
    ''' IsNullOrWhiteSpace sends to the default processors. A Nothing or blank argument to the other
    ''' constructor takes the same route.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructors"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

#End Region

#Region "Private Methods"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Sub _InitializeProcessors()
        ' The lambdas capture Me and read _connectionString only when Value is first touched,
        ' which is after the constructor has finished assigning it.
        _titlesProcessor = New Lazy(Of Processors.TitlesProcessor)(Function() _LoadTitlesProcessor())
        _utilitiesProcessor = New Lazy(Of Processors.UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Function _LoadTitlesProcessor() As Processors.TitlesProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.TitlesProcessor
        End If

        Return New Processors.TitlesProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Function _LoadUtilitiesProcessor() As Processors.UtilitiesProcessor
        ' Uses the same test on the same read-only field as _LoadTitlesProcessor, so both
        ' processors always make the same connection choice.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.UtilitiesProcessor()
        End If

        Return New Processors.UtilitiesProcessor(_connectionString)
    End Function

#End Region

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub AddEventLog(ByVal args As TitleEventLogArgs)
        _titlesProcessor.Value.AddEventLog(args)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function AddMake(ByVal titleMakeEntity As TitleMakeEntity) As List(Of ValidationItem)
        Return _titlesProcessor.Value.AddMake(titleMakeEntity)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function DoesTitleNumberExist(ByVal titleNumberToCheck As String, ByVal titleIdToIgnore As Integer) _
        As Boolean
        Return _titlesProcessor.Value.DoesTitleNumberExist(titleNumberToCheck, titleIdToIgnore)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function EditMake(ByVal titleMakeEntity As TitleMakeEntity) As List(Of ValidationItem)
        Return _titlesProcessor.Value.EditMake(titleMakeEntity)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function ExportTitlesFile(ByVal criteria As TitlesExportCriteria) As List(Of String)
        Return _titlesProcessor.Value.ExportTitlesFile(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetBrandCodesForSelection(ByVal includeBlankFirstEntry As Boolean) As List(Of StandardComboBoxItem)
        Return _titlesProcessor.Value.GetBrandCodesForSelection(includeBlankFirstEntry)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetBodiesForSearchControl(ByVal criteria As TitlesSearchDropdownCriteria) _
        As List(Of StringValueComboBoxItem)
        Return _titlesProcessor.Value.GetBodiesForSearchControl(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetLiens(ByVal criteria As LienCriteria) As List(Of Lien)
        ' The null check runs before Value, so if it throws, the titles processor is not
        ' constructed.
        Argument.IsNotNull(criteria, "criteria")
        Return _titlesProcessor.Value.GetLiens(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetMakesForSearchControl(ByVal criteria As TitlesSearchDropdownCriteria) _
        As List(Of StringValueComboBoxItem)
        Return _titlesProcessor.Value.GetMakesForSearchControl(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetNextTitleNumber(ByVal formatReturnValue As Boolean) As String
        Return _titlesProcessor.Value.GetNextTitleNumber(formatReturnValue)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetMakes() As List(Of TitleMakeEntity)
        Return _titlesProcessor.Value.GetMakes()
    End Function

    Public Function GetTitleMakesListFormSettingsInitializationInfo(ByVal userID As Integer) _
        As TitleMakesListFormSettingsInitializationInfo
        ' A new result is built on every call, and any property not assigned below keeps the
        ' default that TitleMakesListFormSettingsInitializationInfo gives it.
        Dim result As New TitleMakesListFormSettingsInitializationInfo

        Dim height As String
        Dim width As String
        Dim x As String
        Dim y As String

        ' All four reads go through the same lazily built utilities processor, each keyed by a
        ' fixed option name and the given user id.
        height = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleMakes_grid_size_height", .UserId = userID})

        width = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleMakes_grid_size_width", .UserId = userID})

        x = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleMakes_grid_location_x", .UserId = userID})

        y = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleMakes_grid_location_y", .UserId = userID})

        ' Size is applied only as a pair. With height "600" and width "800", FormSizeHeight
        ' becomes 600 and FormSizeWidth 800. If width is blank or not numeric, neither size
        ' property is set, even when height is valid.
        If IsNumeric(height) AndAlso IsNumeric(width) Then
            ' CInt rounds a fractional string to the nearest integer, sending halves to the even
            ' value, so "600.5" becomes 600. A numeric string outside the Integer range throws
            ' OverflowException here.
            result.FormSizeHeight = CInt(height)
            result.FormSizeWidth = CInt(width)
        End If

        ' Location follows the same all-or-nothing rule, so a stored x without a stored y leaves
        ' both coordinates unset.
        If IsNumeric(x) AndAlso IsNumeric(y) Then
            result.FormLocationXCoordinate = CInt(x)
            result.FormLocationYCoordinate = CInt(y)
        End If

        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetTitlesWithUnreleasedLiensByDocumentID(ByVal documentId As Integer) As List(Of TitleLien)
        ' The documentId check comes before Value, so if it throws, the titles processor is
        ' neither created nor queried.
        Argument.IsNumericAndGreaterThanZero(documentId, "documentId")
        Return _titlesProcessor.Value.GetTitlesWithUnreleasedLiensByDocumentID(documentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetVINtelligenceInfo(ByVal titleID As Integer) As VINtelligenceVINValidationInfo
        Return _titlesProcessor.Value.GetVINtelligenceInfo(titleID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function IsTitleMakeCodeInUse(ByVal code As String) As Boolean
        Return _titlesProcessor.Value.IsTitleMakeCodeInUse(code)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function ReplaceLienTags(ByVal stringToFormat As String,
                                    ByVal lienHolder As String,
                                    ByVal lienAmount As Decimal,
                                    ByVal documentNumber As String,
                                    ByVal recordDate As DateTime) _
        As String
        Return _titlesProcessor.Value.ReplaceLienTags(stringToFormat, lienHolder, lienAmount, documentNumber, recordDate)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub TerminateAndReleaseLiens(ByVal arguments As LienTerminationArguments)
        ' arguments is checked first because the next two lines read its members. All three checks
        ' finish before the processor is touched.
        Argument.IsNotNull(arguments, "arguments")
        Argument.IsNotNull(arguments.Liens, "criteria.Liens")
        Argument.IsNotNull(arguments.TerminationDocumentId, "criteria.TerminationDocumentId")

        _titlesProcessor.Value.TerminateAndReleaseLiens(arguments)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub ActivateMakes(ByVal ids As List(Of Integer))
        ' The id list reaches the processor exactly as given, with no null or empty check at this
        ' level.
        _titlesProcessor.Value.ActivateMakes(ids)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub DeactivateMakes(ByVal ids As List(Of Integer))
        _titlesProcessor.Value.DeactivateMakes(ids)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub UpdateVINReturnCode(ByVal titleID As Integer, ByVal returnCode As VINTelligenceReturnCodes)
        _titlesProcessor.Value.UpdateVINReturnCode(titleID, returnCode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub UpdateTitleType(ByVal titleId As Integer, ByVal type As String)
        _titlesProcessor.Value.UpdateTitleType(titleId, type)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function IsBrandCodeInUse(ByVal codeId As Integer) As Boolean
        Return _titlesProcessor.Value.IsBrandCodeInUse(codeId)
    End Function
End Class
