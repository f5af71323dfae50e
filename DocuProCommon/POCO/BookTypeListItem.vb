Namespace POCO
    ''' <summary>
    ''' A lighter view of BookType without MaxPages, AllowOverage, IncrementType and Active.
    ''' </summary>
    Public Class BookTypeListItem
        Public Property BookTypeId As Integer
        Public Property Name As String
        Public Property AutoBook As Boolean
        Public Property CurrentBook As String
        Public Property NextAvailablePage As Integer
    End Class
End Namespace
