Namespace POCO
    Public Class DepartmentInstrumentGridItem
        Public Property DepartmentId As Integer
        Public Property DepartmentName As String
        ''' <summary>
        ''' This is nullable, so a grid row can have no fee structure selected.
        ''' </summary>
        Public Property FeeStructureId As Integer?
    End Class
End Namespace
