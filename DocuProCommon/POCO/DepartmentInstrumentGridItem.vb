Namespace POCO
    ''' <summary>One department on the edit instrument form, with the fee structure it gives that instrument.</summary>
    Public Class DepartmentInstrumentGridItem
        Public Property DepartmentId As Integer
        Public Property DepartmentName As String
        Public Property FeeStructureId As Integer?
        Public Property FeeStructureName As String
    End Class
End Namespace
