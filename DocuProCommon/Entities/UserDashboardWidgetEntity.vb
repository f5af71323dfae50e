Namespace Entities
    ' UserId Nothing: the dashboard's own layout.
    Public Class UserDashboardWidgetEntity
        Public Property UserDashboardWidgetId As Long
        Public Property DashboardId As Long
        Public Property UserId As Integer?
        Public Property WidgetId As Integer
        Public Property Name As String
        ''' <summary>
        ''' Row and Column give the widget's grid position; nothing here bounds them or stops two
        ''' widgets from sharing a cell.
        ''' </summary>
        Public Property Row As Integer
        Public Property Column As Integer
    End Class
End Namespace
