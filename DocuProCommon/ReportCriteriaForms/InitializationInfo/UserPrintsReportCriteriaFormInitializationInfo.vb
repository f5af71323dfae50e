Imports DocuProCommon.POCO.Lookups

Namespace ReportCriteriaForms.InitializationInfo
    ''' <summary>
    ''' Filter choices for the user prints criteria form, and its form state held as text.
    ''' </summary>
    Public Class UserPrintsReportCriteriaFormInitializationInfo
        Public Property UserFilters As List(Of StandardComboBoxItem)
        Public Property FormState As String
    End Class
End Namespace
