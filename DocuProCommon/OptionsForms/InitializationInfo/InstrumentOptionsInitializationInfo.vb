Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups

Namespace OptionsForms.InitializationInfo
    ''' <summary>
    ''' Carries everything an instrument options form is loaded with in one object: combo box item
    ''' lists, chosen format values, department grid rows, display labels and license flags.
    ''' </summary>
    Public Class InstrumentOptionsInitializationInfo
        ''' <summary>
        ''' Each format list is paired with a Selected integer after it. Neither is checked against
        ''' the other here, and the lists are Nothing until they are assigned.
        ''' </summary>
        Public Property CPLRenewalFormatOptions As List(Of StandardComboBoxItem)
        Public Property SelectedCPLRenewalFormat As Integer
        Public Property BusinessRegistrationRenewalFormatOptions As List(Of StandardComboBoxItem)
        Public Property SelectedBusinessRegistrationRenewalFormat As Integer
        Public Property BusinessRegistrationFormFormatOptions As List(Of StandardComboBoxItem)
        Public Property SelectedBusinessRegistrationFormFormat As Integer
        ''' <summary>
        ''' Department rows, each with a FeeStructureId that may be Nothing.
        ''' </summary>
        Public Property DepartmentGridData As List(Of DepartmentInstrumentGridItem)
        Public Property FeeStructuresComboboxItems As List(Of StandardComboBoxItem)
        Public Property InstrumentGroupComboBoxItems As List(Of StandardComboBoxItem)
        Public Property BookTypeComboBoxItems As List(Of StandardComboBoxItem)
        Public Property WorkflowSchemaComboBoxItems As List(Of StandardComboBoxItem)
        Public Property ERecordingSchemaComboBoxItems As List(Of StandardComboBoxItem)
        Public Property CustomFieldGroupComboBoxItems As List(Of StandardComboBoxItem)
        Public Property AssessorTabLabel As String
        Public Property OfficeState As String
        Public Property BookLabel As String
        Public Property ConvertToUpper As Boolean
        ''' <summary>
        ''' License flags default to False when they are not assigned, so a caller that skips one
        ''' leaves that feature reported as unlicensed.
        ''' </summary>
        Public Property IsLicensedForExtendedFields As Boolean
        Public Property IsLicensedForWorkflow As Boolean
        Public Property IsLicensedForBusinessRegistrations As Boolean
        Public Property IsLicensedForConcealedPistolLicenses As Boolean
        Public Property IsLicensedForBirthDeath As Boolean
        Public Property IsLicensedForeRecording As Boolean
    End Class
End Namespace
