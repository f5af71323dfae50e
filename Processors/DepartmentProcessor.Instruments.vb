Imports Microsoft.EntityFrameworkCore
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups

Partial Public Class DepartmentProcessor
    ''' <summary>Every department, with the fee structure it gives the instrument (0 for none).</summary>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrument)
        Using context = CreateContext()
            Dim fees = context.DepartmentInstruments.Where(Function(d) d.InstrumentId = instrumentID).ToDictionary(Function(d) d.DepartmentId, Function(d) d.FeeStructureId)
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT department_id AS value, name AS display FROM departments ORDER BY name").AsEnumerable().
                Select(Function(d) New DepartmentInstrument With {.DepartmentId = d.Value, .DepartmentName = d.Display, .InstrumentId = instrumentID, .FeeStructureId = fees.GetValueOrDefault(d.Value)}).ToList()
        End Using
    End Function
End Class
