Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    ''' <summary>
    ''' Loads the instrument list form: instrument rows, combo box choices, license flags, saved
    ''' form size and position, and grid layout.
    ''' </summary>
    Public Class InstrumentListInitializationInfo
        Public Property Instruments As List(Of InstrumentListItem)
        ''' <summary>
        ''' A second list of the same item type as Instruments; this class does not link the two
        ''' lists or copy between them.
        ''' </summary>
        Public Property OriginalInstruments As List(Of InstrumentListItem)
        Public Property InstrumentGroupSelections As List(Of StandardComboBoxItem)
        Public Property BookTypeComboBoxItems As List(Of StandardComboBoxItem)
        Public Property WorkflowSchemaComboBoxItems As List(Of StandardComboBoxItem)
        Public Property ERecordingSchemaComboBoxItems As List(Of StandardComboBoxItem)
        Public Property CustomFieldGroupComboBoxItems As List(Of StandardComboBoxItem)
        ''' <summary>
        ''' License flags default to False, and form size and position default to 0.
        ''' </summary>
        Public Property IsLicensedForWorkflow As Boolean
        Public Property IsLicensedForExtendedFields As Boolean
        Public Property IsLicensedForeRecording As Boolean
        Public Property FormHeight As Integer
        Public Property FormWidth As Integer
        Public Property FormXCoordinate As Integer
        Public Property FormYCoordinate As Integer
        Public Property GridViewSettings As String
    End Class
End Namespace
