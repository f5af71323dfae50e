Imports DocuProCommon.POCO

' Members of the department processor that the instrument screens call.
Partial Public Class DepartmentProcessor
    ''' <summary>Every department, with the fee structure it gives the instrument (0 for none).</summary>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As List(Of DepartmentInstrument)
        Using context = CreateContext()
            Dim departments = context.QueryComboBoxItems($"SELECT department_id AS value, name AS display FROM departments ORDER BY name")
            Dim feeStructures = context.DepartmentInstruments.Where(Function(d) d.InstrumentId = instrumentID).ToDictionary(Function(d) d.DepartmentId, Function(d) d.FeeStructureId)
            Return departments.Select(Function(d) New DepartmentInstrument With {.DepartmentId = d.Value, .DepartmentName = d.Display, .InstrumentId = instrumentID,
                .FeeStructureId = feeStructures.GetValueOrDefault(d.Value)}).ToList()
        End Using
    End Function
End Class
