Namespace Enums
    ''' <summary>
    ''' The accounts a list of accounts holds.
    ''' </summary>
    Public Enum RevenueAccountTypes
        All = 0
        RevenueAccounts = 1
        OtherAccounts = 2
    End Enum
End Namespace
