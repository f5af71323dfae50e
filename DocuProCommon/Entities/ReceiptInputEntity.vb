Namespace Entities
    Public Class ReceiptInputEntity
        Public Property ReceiptInputId As Integer
        Public Property ReceiptItemId As Integer
        ''' <summary>
        ''' Holds a code string, not a FeeInputId; Value is likewise a string.
        ''' </summary>
        Public Property FeeInputCode As String
        Public Property Value As String
    End Class
End Namespace
