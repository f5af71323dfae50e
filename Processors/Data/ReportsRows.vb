Imports DocuProCommon.Enums

Namespace Data
    ''' <summary>A report layout; a sub-definition points at its parent.</summary>
    Public Class ReportDefinitionRow
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property ReportType As ReportTypes
        Public Property LayoutData As String
        Public Property ParentReportDefinitionId As Integer?
        Public Property IsCustomReceipt As Boolean
        Public Property IsActive As Boolean
    End Class

    Public Class MaritalStatusType
        Public Property MaritalStatusTypeId As Integer
        Public Property Name As String
    End Class
End Namespace
