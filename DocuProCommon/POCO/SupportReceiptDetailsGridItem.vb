Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' One receipt row for a grid: number, type, date, user, total and void flag; ReceiptDate is
    ''' nullable, so it may be empty.
    ''' </summary>
    Public Class SupportReceiptDetailsGridItem
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptType As ReceiptTypes
        Public Property ReceiptDate As DateTime?
        Public Property UserName As String
        Public Property Total As Decimal
        Public Property IsVoid As Boolean
    End Class
End Namespace
