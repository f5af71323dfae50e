Imports DocuProCommon.POCO.Lookups

Namespace ReportCriteriaForms.InitializationInfo
    Public Class UserPrintsReportCriteriaFormInitializationInfo
        Public Property UserFilters As List(Of StandardComboBoxItem)
        ''' <summary>The saved state of the form, as the user left it.</summary>
        Public Property FormState As String
    End Class
End Namespace
