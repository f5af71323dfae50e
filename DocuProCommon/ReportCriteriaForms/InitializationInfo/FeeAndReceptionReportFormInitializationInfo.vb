Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.InitializationInfo

Namespace ReportCriteriaForms.InitializationInfo
    ''' <summary>
    ''' Everything the fee and reception criteria form needs at start: labels, the county name, a
    ''' disclaimer, lookup lists for book types, classes, customers, departments and instrument
    ''' types, licence and permission flags, and display options; the lists stay Nothing until
    ''' assigned.
    ''' </summary>
    Public Class FeeAndReceptionReportFormInitializationInfo
        Public Property AssessorTabLabel As String
        Public Property AuthorizedToViewRestrictedDocuments As Boolean
        Public Property BookLabel As String
        Public Property BookTypes As List(Of StandardComboBoxItem)
        Public Property Classes As List(Of StandardComboBoxItem)
        Public Property CountyName As String
        Public Property Customers As List(Of StandardComboBoxItem)
        Public Property Departments As List(Of StandardComboBoxItem)
        Public Property Disclaimer As String
        Public Property InstrumentTypes As List(Of StandardComboBoxItem)
        Public Property IsLicensedForExtendedFieldsModule As Boolean
        Public Property PageLabel As String
        Public Property ShowVolumeCert As Boolean
        Public Property UseMetesAndBounds As Boolean
        Public Property UseLongTimeFormat As Boolean
        ''' <summary>
        ''' Settings handed on to the legals subreport; Nothing until assigned.
        ''' </summary>
        Public Property LegalsSubreportInitializationInfo As FeeAndReceptionLegalsSubreportInitializationInfo
    End Class
End Namespace
