Imports DocuProCommon.Enums

Namespace Data
    ''' <summary>A report layout; a sub-definition points at its parent.</summary>
    Public Class ReportDefinition
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property ReportType As ReportTypes
        Public Property LayoutData As String
        Public Property ParentReportDefinitionId As Integer?
    End Class

    Public Class MaritalStatusType
        Public Property MaritalStatusTypeId As Integer
        Public Property Name As String
    End Class

    Public Class IdTextRow
        Public Property Id As Integer
        Public Property Text As String
    End Class

    ''' <summary>A receipt item paid into a revenue account, with its document's pages and instruments.</summary>
    Public Class RevenueItemRow
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property DocumentId As Integer?
        Public Property Pages As Integer
        Public Property Instruments As Integer
    End Class
End Namespace
