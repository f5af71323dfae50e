Namespace Entities
    ''' <summary>One fee of a fee structure, as the receipts area stores it.</summary>
    Public Class FeeItemEntity
        Public Property FeeItemId As Integer
        Public Property FeeStructureId As Integer
        Public Property Description As String
        Public Property Formula As String
    End Class
End Namespace
