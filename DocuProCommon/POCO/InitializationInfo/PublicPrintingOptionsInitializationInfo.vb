Namespace POCO.InitializationInfo
    Public Class PublicPrintingOptionsInitializationInfo
        Public Property Departments As List(Of Lookups.StandardComboBoxItem)
        ''' <summary>
        ''' Plain Integer ids that default to 0; nothing here checks them against Departments.
        ''' </summary>
        Public Property PublicPrintingDepartment As Integer
        Public Property PublicPrintingInstrument As Integer
    End Class
End Namespace
