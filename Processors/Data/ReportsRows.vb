Imports DocuProCommon.Enums

Namespace Data
    ''' <summary>
    ''' The context names ReportDefinitionId as the key explicitly because the Row suffix breaks the
    ''' naming convention.
    ''' </summary>
    Public Class ReportDefinitionRow
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property ReportType As ReportTypes
        Public Property LayoutData As String
        Public Property ParentReportDefinitionId As Integer?
        Public Property IsCustomReceipt As Boolean
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' DeathRecordsProcessor lists these in id order as combo items.
    ''' </summary>
    Public Class MaritalStatusType
        Public Property MaritalStatusTypeId As Integer
        Public Property Name As String
    End Class
End Namespace
