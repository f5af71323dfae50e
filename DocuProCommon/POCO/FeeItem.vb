Namespace POCO
    Public Class FeeItem
        Public Property FeeItemId As Integer
        Public Property FeeStructureId As Integer
        Public Property Description As String
        ''' <summary>
        ''' Formula is stored as a string; nothing here parses or checks it.
        ''' </summary>
        Public Property Formula As String
        ''' <summary>
        ''' AccountId may be Nothing, and IsActive starts True.
        ''' </summary>
        Public Property AccountId As Integer?
        Public Property SortOrder As Integer
        Public Property IsActive As Boolean = True
    End Class
End Namespace
