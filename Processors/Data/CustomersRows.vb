Namespace Data
    Public Class CustomerGroup
        Public Property CustomerGroupId As Integer
        Public Property Name As String
    End Class

    Public Class CustomerGroupMember
        Public Property CustomerId As Integer
        Public Property GroupId As Integer
    End Class

    ''' <summary>A deposit (positive) to or a charge (negative) on a customer's prepaid account.</summary>
    Public Class CustomerAccountEntry
        Public Property CustomerAccountEntryId As Integer
        Public Property CustomerId As Integer
        Public Property EntryDate As DateTime
        Public Property Amount As Decimal
    End Class
End Namespace
