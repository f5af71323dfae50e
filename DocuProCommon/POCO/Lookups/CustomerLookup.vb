Namespace POCO.Lookups
    Public Class CustomerLookup
        Public Property CustomerId As Integer
        Public Property Name As String
        ''' <summary>
        ''' SelectionName is a second display string alongside Name.
        ''' </summary>
        Public Property SelectionName As String
    End Class
End Namespace
