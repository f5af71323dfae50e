Imports DocuProCommon.Entities

Namespace ExportClasses.FeeStructures
    Public Class FeeSetupExport
        ''' <summary>
        ''' Both lists start as Nothing, so callers must assign them before adding items.
        ''' </summary>
        Public Property FeeInputs As List(Of FeeInputExport)
        Public Property FeeStructures As List(Of FeeStructureEntity)
    End Class
End Namespace
