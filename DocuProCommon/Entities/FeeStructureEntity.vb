Imports DocuProCommon.POCO

Namespace Entities
    Public Class FeeStructureEntity
        Public Property FeeStructureId As Integer
        Public Property Name As String
        Public Property IsActive As Boolean
        ''' <summary>
        ''' Holds POCO FeeItem objects, not FeeItemEntity, and starts as an empty list.
        ''' </summary>
        Public Property FeeItems As New List(Of FeeItem)
    End Class
End Namespace
