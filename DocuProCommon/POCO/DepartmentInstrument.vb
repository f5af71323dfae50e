Namespace POCO
    ''' <summary>
    ''' The fee structure that a department gives an instrument. The names are filled for display.
    ''' </summary>
    Public Class DepartmentInstrument
        Public Property DepartmentId As Integer
        Public Property InstrumentId As Integer
        ''' <summary>0 when the department gives the instrument none.</summary>
        Public Property FeeStructureId As Integer
        Public Property DepartmentName As String
        Public Property InstrumentName As String
    End Class
End Namespace
