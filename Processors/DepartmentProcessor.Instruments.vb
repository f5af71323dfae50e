Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class DepartmentProcessor
    ''' <summary>Every department, with the fee structure it gives the instrument, if any.</summary>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrumentGridItem)
        Using context = CreateContext()
            Dim fees = context.DepartmentInstruments.Where(Function(d) d.InstrumentId = instrumentID).ToList()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT department_id AS value, name AS display FROM departments ORDER BY name").AsEnumerable().
                Select(Function(d) New DepartmentInstrumentGridItem With {.DepartmentId = d.Value, .DepartmentName = d.Display,
                    .FeeStructureId = fees.FirstOrDefault(Function(f) f.DepartmentId = d.Value)?.FeeStructureId}).ToList()
        End Using
    End Function
End Class
