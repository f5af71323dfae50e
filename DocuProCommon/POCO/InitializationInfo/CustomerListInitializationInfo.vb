Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    ''' <summary>
    ''' Loads the customer list with an embedded EditCustomerInitializationInfo, the customers, the
    ''' group choices and the grid settings.
    ''' </summary>
    Public Class CustomerListInitializationInfo
        Public Property EditCustomerInitializationInfo As EditCustomerInitializationInfo
        Public Property Customers As List(Of Customer)
        Public Property GroupSelections As List(Of StandardComboBoxItem)
        ''' <summary>
        ''' GridViewSettings is a single string, and its format is not defined here.
        ''' </summary>
        Public Property GridViewSettings As String
    End Class
End Namespace
