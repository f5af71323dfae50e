Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    Public Class EditCustomerInitializationInfo
        Public Property IsNew As Boolean
        ''' <summary>
        ''' This is the POCO Customer, so GroupIds and Password come along with the inherited
        ''' customer fields.
        ''' </summary>
        Public Property Customer As Customer
        ''' <summary>
        ''' The balance is a separate Decimal here, not a property of Customer.
        ''' </summary>
        Public Property CustomerBalance As Decimal
        Public Property GroupSelections As List(Of StandardComboBoxItem)
        Public Property StateSelections As List(Of StandardComboBoxItem)
        Public Property Sources As List(Of StandardComboBoxItem)
    End Class
End Namespace
