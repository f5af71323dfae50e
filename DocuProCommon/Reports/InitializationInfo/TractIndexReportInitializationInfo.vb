Namespace Reports.InitializationInfo
    ''' <summary>
    ''' Whether to show VolCert, and the label text used for it.
    ''' </summary>
    Public Class TractIndexReportInitializationInfo
        Public Property ShowVolCert As Boolean
        Public Property VolCertLabelText As String
    End Class
End Namespace
