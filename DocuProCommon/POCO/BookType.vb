Namespace POCO
    Public Class BookType
        Public Property BookTypeId As Integer
        Public Property Name As String
        Public Property AutoBook As Boolean
        Public Property CurrentBook As String
        Public Property NextAvailablePage As Integer
        ''' <summary>
        ''' When unset, MaxPages is 0, AllowOverage is False and IncrementType is Numeric, the
        ''' enum's zero member; only Active has an initializer and starts True.
        ''' </summary>
        Public Property MaxPages As Integer
        Public Property AllowOverage As Boolean
        Public Property IncrementType As Enums.IncrementTypes
        Public Property Active As Boolean = True
    End Class
End Namespace
