Namespace POCO
    ''' <summary>The fee structure (0 for none) that a department gives an instrument.</summary>
    Public Class DepartmentInstrument
        Public Property DepartmentId As Integer
        Public Property InstrumentId As Integer
        Public Property FeeStructureId As Integer
        Public Property DepartmentName As String
    End Class
End Namespace
