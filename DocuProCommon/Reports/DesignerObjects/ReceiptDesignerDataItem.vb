Imports System.ComponentModel.DataAnnotations.Schema

Namespace Reports.DesignerObjects
    Public Class ReceiptDesignerDataItem
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptDate As Date?
        Public Property CustomerName As String
        Public Property UserName As String
        Public Property Total As Decimal
        ''' <summary>
        ''' NotMapped keeps Entity Framework from treating the line items as a column or relation,
        ''' so a query mapping this type leaves them as the empty list.
        ''' </summary>
        <NotMapped>
        Public Property Items As New List(Of ReceiptDesignerLineItem)
    End Class
End Namespace
