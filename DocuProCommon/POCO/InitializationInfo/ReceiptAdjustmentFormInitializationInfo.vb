Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    ''' <summary>
    ''' Combo lists and behavior flags for a receipt adjustment form.
    ''' </summary>
    Public Class ReceiptAdjustmentFormInitializationInfo
        Public Property AdjustmentTypes As List(Of StandardComboBoxItem)
        Public Property CashDrawers As List(Of StandardComboBoxItem)
        Public Property PaymentTypes As List(Of StandardComboBoxItem)
        ''' <summary>
        ''' The date and time flags are independent Booleans, all False unless set, and this class
        ''' sets no rule between them.
        ''' </summary>
        Public Property UseLongTimeFormat As Boolean
        Public Property SetReceiptDateTimeOnSave As Boolean
        Public Property SetReceiptDateTimeOnOpen As Boolean
        Public Property LeaveReceiptDateTimeBlank As Boolean
        Public Property LeaveReceiptTimeBlank As Boolean
        ''' <summary>
        ''' Voiding one's own adjustments and voiding others' are separate permissions, both False
        ''' unless set.
        ''' </summary>
        Public Property CanVoidOwnAdjustment As Boolean
        Public Property CanVoidOthersAdjustment As Boolean
    End Class
End Namespace
