Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups

''' <summary>The accounts that receipt amounts post to.</summary>
Partial Public Class AccountProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Accounts "
    ''' <summary>
    ''' Lists accounts as value and display pairs sorted by name. Inactive accounts are left out
    ''' unless IncludeInactive is set, and accounts of another type are left out unless the filter
    ''' is All.
    ''' </summary>
    Public Function GetAccountsForSelection(criteria As AccountCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim accountType As RevenueAccountTypes = criteria.RevenueAccountTypeFilter
            Dim items = context.Accounts.Where(Function(a) (criteria.IncludeInactive OrElse a.IsActive) AndAlso (accountType = RevenueAccountTypes.All OrElse a.AccountType = accountType)).
                OrderBy(Function(a) a.Name).Select(Function(a) New StandardComboBoxItem With {.Value = a.AccountId, .Display = a.Name}).ToList()
            ' Inserted after sorting, so this entry stays first; it has the value 0, and Nothing
            ' text becomes an empty string.
            If criteria.IncludeInitialEntry Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.InitialEntryText, String.Empty)))
            Return items
        End Using
    End Function
#End Region
End Class
