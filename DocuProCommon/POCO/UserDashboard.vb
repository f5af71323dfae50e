Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>A dashboard that a user may open.</summary>
    Public Class UserDashboard
        Public Property DashboardId As Long
        Public Property Name As String
        Public Property DashboardType As DashboardTypes
    End Class
End Namespace
