Namespace Enums
    Public Enum ReceiptTypes
        ''' <summary>
        ''' The values 1 to 3 are explicit, so reordering the lines keeps the numbers.
        ''' </summary>
        Standard = 1
        Adjustment = 2
        Prepaid = 3
    End Enum
End Namespace
