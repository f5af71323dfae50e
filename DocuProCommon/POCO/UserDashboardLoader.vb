Namespace POCO
    ''' <summary>
    ''' A widget with the row and column where it sits, plus its internal key and name.
    ''' </summary>
    Public Class UserDashboardLoader
        Public Property WidgetId As Integer
        Public Property InternalKey As Integer
        Public Property Name As String
        Public Property Row As Integer
        Public Property Column As Integer
    End Class
End Namespace
