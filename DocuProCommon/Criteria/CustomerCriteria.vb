Namespace Criteria
    Public Class CustomerCriteria
        ''' <summary>
        ''' Both ids are nullable and can be left unset; InitialEntryText starts as String.Empty and
        ''' pairs with IncludeBlankEntry.
        ''' </summary>
        Public Property CustomerId As Integer?
        Public Property GroupId As Integer?
        Public Property IncludeInactiveCustomers As Boolean
        Public Property IncludeBlankEntry As Boolean
        Public Property InitialEntryText As String = String.Empty
    End Class
End Namespace
