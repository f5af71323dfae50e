' Exposes marriage-license lookups and settings through a service that forwards to one lazily
' created MarriageLicenseProcessor. As in the other services, the connection string captured by
' the constructor decides which processor constructor runs on the first Value access, and that
' instance is reused afterward. The single-entity lookups and the license-number, control-number
' and state-string methods check their arguments with Argument before the processor is reached,
' while the rest pass straight through. One initialization method combines field types with a
' state's fields for the validation-settings screen.
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.Entities
Imports Processors
Imports DocuProCommon.Enums
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core
Imports DocuProCommon.POCO.InitializationInfo

Public Class MarriageLicenseService

#Region "Variables and Constructors"
    Private _marriageLicenseProcessor As Lazy(Of MarriageLicenseProcessor)
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New()
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Sub _InitializeProcessors()
        _marriageLicenseProcessor = _
            New Lazy(Of MarriageLicenseProcessor)(Function() _LoadMarriageLicenseProcessor)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Function _LoadMarriageLicenseProcessor() As MarriageLicenseProcessor
        ' An empty or whitespace connection string, including the String.Empty left by the
        ' parameterless constructor, selects the default MarriageLicenseProcessor.
        If String.IsNullOrWhiteSpace(_connectionString) = True Then
            Return New MarriageLicenseProcessor
        Else
            Return New MarriageLicenseProcessor(_connectionString)
        End If
    End Function
#End Region

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetGenderEntities() As List(Of MarriageGenderEntity)
        Return _marriageLicenseProcessor.Value.GetGenderEntities()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetMarriageFieldsForState(marriageState As MarriageStates, context As FieldValidationContexts) As List(Of MarriageStateFieldEntity)
        Return _marriageLicenseProcessor.Value.GetMarriageFieldsForState(marriageState, context)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Function GetMarriageFieldValidationSettingsInitializationInfo(marriageState As MarriageStates) As MarriageFieldValidationInitializationInfo
        Dim marriageFieldValidationInitializationInfo As New MarriageFieldValidationInitializationInfo()
        marriageFieldValidationInitializationInfo.MarriageFieldTypes = _marriageLicenseProcessor.Value.GetMarriageFieldTypes()
        ' The field list is always requested in the ValidationSettings context, whatever context
        ' callers of GetMarriageFieldsForState use elsewhere.
        marriageFieldValidationInitializationInfo.MarriageFields = _marriageLicenseProcessor.Value.GetMarriageFieldsForState(marriageState, FieldValidationContexts.ValidationSettings)
        Return marriageFieldValidationInitializationInfo
    End Function
    Public Function GetMarriageEndReasonEntity(criteria As MarriageEndReasonCriteria) As MarriageEndReasonEntity

        ' A lookup may be keyed by description or by id. With a blank description the id goes
        ' through IsNumericAndGreaterThanZero, so EndReasonId 0 or Nothing with description ""
        ' reaches that check; with a non-blank description the id may be left without a value. A
        ' Nothing criteria fails on this first property read.
        If String.IsNullOrWhiteSpace(criteria.EndReasonDescription) = True Then
            Argument.IsNumericAndGreaterThanZero(criteria.EndReasonId, "criteria.EndReasonId")
        Else
            If criteria.EndReasonId.HasValue = False Then
                Argument.IsNotNullOrWhiteSpace(criteria.EndReasonDescription, "criteria.EndReasonDescription")
            End If
        End If

        Return _marriageLicenseProcessor.Value.GetMarriageEndReasonEntity(criteria)
    End Function
    Public Function GetMarriageStateEntity(criteria As StateCriteria) As MarriageStateEntity

        ' This follows the same id-or-text rule as the end-reason lookup, with StateAbbreviation
        ' as the text key: a blank abbreviation means StateId is checked, and a present
        ' abbreviation lets StateId have no value.
        If String.IsNullOrWhiteSpace(criteria.StateAbbreviation) = True Then
            Argument.IsNumericAndGreaterThanZero(criteria.StateId, "criteria.StateId")
        Else
            If criteria.StateId.HasValue = False Then
                Argument.IsNotNullOrWhiteSpace(criteria.StateAbbreviation, "criteria.StateAbbreviation")
            End If
        End If

        Return _marriageLicenseProcessor.Value.GetMarriageStateEntity(criteria)
    End Function
    Public Function GetMarriageRaceEntity(criteria As MarriageRaceCriteria) As MarriageRaceEntity

        ' The same rule applies again, here with RaceDescription and MarriageRaceId.
        If String.IsNullOrWhiteSpace(criteria.RaceDescription) = True Then
            Argument.IsNumericAndGreaterThanZero(criteria.MarriageRaceId, "criteria.MarriageRaceId")
        Else
            If criteria.MarriageRaceId.HasValue = False Then
                Argument.IsNotNullOrWhiteSpace(criteria.RaceDescription, "criteria.RaceDescription")
            End If
        End If

        Return _marriageLicenseProcessor.Value.GetMarriageRaceEntity(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Function GetMarriageStateFromString(stateString As String) As MarriageStates
        ' A blank state string is stopped here, before the processor converts it to a
        ' MarriageStates value.
        Argument.IsNotNullOrWhiteSpace(stateString, "stateString")
        Return _marriageLicenseProcessor.Value.GetMarriageStateFromString(stateString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetRaces(onlyRacesWithExportValue As Boolean, includeInactive As Boolean) As List(Of MarriageRaceEntity)
        Return _marriageLicenseProcessor.Value.GetRaces(onlyRacesWithExportValue, includeInactive)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetRaceExportValue(raceID As Integer) As Integer?
        Return _marriageLicenseProcessor.Value.GetRaceExportValue(raceID)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function IsLicenseNumberUsed(licenseNumberToCheck As String, licenseIdToIgnore As Integer) As Boolean
        ' Only the license number is checked; licenseIdToIgnore is forwarded as given, so any
        ' Integer, including 0, reaches the processor.
        Argument.IsNotNullOrWhiteSpace(licenseNumberToCheck, "licenseNumberToCheck")
        Return _marriageLicenseProcessor.Value.IsLicenseNumberUsed(licenseNumberToCheck, licenseIdToIgnore)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function IsMasterControlNumberUsed(masterControlNumber As String) As Boolean
        ' The control number must pass the non-blank check before the processor lookup.
        Argument.IsNotNullOrWhiteSpace(masterControlNumber, "masterControlNumber")
        Return _marriageLicenseProcessor.Value.IsMasterControlNumberUsed(masterControlNumber)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub UpdateMarriageLicenseSettings(marriageStateFieldEntities As List(Of MarriageStateFieldEntity))

        ' The list is forwarded as given, with no check here for Nothing or an empty list.
        _marriageLicenseProcessor.Value.UpdateMarriageLicenseSettings(marriageStateFieldEntities)
    End Sub
End Class
