Namespace POCO
    ' The fee structure that a department gives an instrument.
    Public Class DepartmentInstrument
        Public Property DepartmentInstrumentId As Integer
        Public Property DepartmentId As Integer
        Public Property InstrumentId As Integer
        Public Property FeeStructureId As Integer?
    End Class
End Namespace
