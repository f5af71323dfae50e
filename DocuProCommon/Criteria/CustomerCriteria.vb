Namespace Criteria
    Public Class CustomerCriteria
        Public Property CustomerId As Integer?
        ''' <summary>Part of the name or selection name.</summary>
        Public Property Name As String
        Public Property GroupId As Integer?
        Public Property IncludeInactiveCustomers As Boolean
        Public Property IncludeBlankEntry As Boolean
        Public Property InitialEntryText As String = String.Empty
    End Class
End Namespace
