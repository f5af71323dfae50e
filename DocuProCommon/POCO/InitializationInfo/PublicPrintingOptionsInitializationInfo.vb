Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    Public Class PublicPrintingOptionsInitializationInfo
        Public Property Departments As List(Of StandardComboBoxItem)
        Public Property PublicPrintingDepartment As Integer
        Public Property PublicPrintingInstrument As Integer
    End Class
End Namespace
