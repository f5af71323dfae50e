Imports DocuProCommon.Enums

Namespace Criteria
    Public Class AccountCriteria
        Public Property IncludeInactive As Boolean
        Public Property RevenueAccountTypeFilter As RevenueAccountTypes
        Public Property IncludeInitialEntry As Boolean
        ''' <summary>
        ''' Defaults to an empty string, not Nothing; it is paired with IncludeInitialEntry, which
        ''' defaults to False.
        ''' </summary>
        Public Property InitialEntryText As String = ""
    End Class
End Namespace
