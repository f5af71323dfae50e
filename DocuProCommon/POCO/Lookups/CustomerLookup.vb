Namespace POCO.Lookups
    Public Class CustomerLookup
        Public Property CustomerId As Integer
        Public Property Name As String
        Public Property SelectionName As String
        Public Property DefaultSourceId As Integer?
        Public Property DefaultReturnMethodId As Integer?
        Public Property IsPrepaid As Boolean
    End Class
End Namespace
