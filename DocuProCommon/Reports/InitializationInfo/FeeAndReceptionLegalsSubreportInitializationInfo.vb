Namespace Reports.InitializationInfo
    ''' <summary>
    ''' Settings for the legals subreport: three custom labels, each paired with its own Show flag,
    ''' plus a subdivision-only option and a section-township-range option.
    ''' </summary>
    Public Class FeeAndReceptionLegalsSubreportInitializationInfo
        Public Property CustomLabel1 As String
        Public Property CustomLabel2 As String
        Public Property CustomLabel3 As String
        Public Property LegalSubdivisionOnly As Boolean
        Public Property ShowCustomLabel1 As Boolean
        Public Property ShowCustomLabel2 As Boolean
        Public Property ShowCustomLabel3 As Boolean
        Public Property UseSectionTownshipRange As Boolean
    End Class
End Namespace
