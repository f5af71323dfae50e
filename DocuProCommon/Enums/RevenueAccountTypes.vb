Namespace Enums
    Public Enum RevenueAccountTypes
        ''' <summary>
        ''' All is 0, the default, and is a separate value from both account groups.
        ''' </summary>
        All = 0
        RevenueAccounts = 1
        OtherAccounts = 2
    End Enum
End Namespace
