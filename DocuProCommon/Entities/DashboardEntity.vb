Imports DocuProCommon.Enums

Namespace Entities
    Public Class DashboardEntity
        ''' <summary>
        ''' A Long, unlike most ids here, which are Integer.
        ''' </summary>
        Public Property DashboardId As Long
        Public Property Name As String
        ''' <summary>
        ''' Starts as DashboardTypes.County; UserId stays Nothing unless set.
        ''' </summary>
        Public Property DashboardType As DashboardTypes = DashboardTypes.County
        Public Property UserId As Integer?
    End Class
End Namespace
