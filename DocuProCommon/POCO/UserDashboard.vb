Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' A dashboard's Long id, its name and its dashboard type.
    ''' </summary>
    Public Class UserDashboard
        Public Property DashboardId As Long
        Public Property Name As String
        Public Property DashboardType As DashboardTypes
    End Class
End Namespace
