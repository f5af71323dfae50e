Namespace POCO
    Public Class FeeStructure
        Public Property FeeStructureId As Integer
        Public Property Name As String
        Public Property IsActive As Boolean = True
        ''' <summary>
        ''' This starts as an empty list, and IsActive starts True for a new structure.
        ''' </summary>
        Public Property FeeItems As New List(Of FeeItem)
    End Class
End Namespace
