Namespace POCO.InitializationInfo
    ''' <summary>
    ''' Bundles the assessor service choice and its settings with the department and instrument
    ''' group lists for the return documents form.
    ''' </summary>
    Public Class ReturnDocumentsFormInitializationInfo
        ''' <summary>
        ''' When unset, this is AssessorServiceTypes.None, the enum's zero member.
        ''' </summary>
        Public Property AssessorServiceType As Enums.AssessorServiceTypes
        ''' <summary>
        ''' An Integer count that is 0 unless assigned.
        ''' </summary>
        Public Property OverrideDaysRemaining As Integer
        Public Property IsAssesorServiceDefined As Boolean
        Public Property ControlState As String
        Public Property Departments As List(Of Lookups.StandardComboBoxItem)
        Public Property InstrumentGroups As List(Of Lookups.StandardComboBoxItem)
        Public Property SendImagesToAssessor As Boolean
        Public Property SystemUserId As Integer
        Public Property AssessorServicePassword As String
        Public Property AssessorServiceUsername As String
        Public Property OrionSiteID As String
        Public Property OrionUserID As String
    End Class
End Namespace
