Namespace POCO
    Public Class CashDrawer
        Public Property CashDrawerId As Integer
        Public Property Name As String
        ''' <summary>
        ''' This starts True, so a new drawer is active unless it is cleared.
        ''' </summary>
        Public Property IsActive As Boolean = True
    End Class
End Namespace
