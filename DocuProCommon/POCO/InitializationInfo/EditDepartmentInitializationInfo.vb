Namespace POCO.InitializationInfo
    Public Class EditDepartmentInitializationInfo
        Public Property Department As Department
        ''' <summary>
        ''' Instrument choices as StandardComboBoxItem values paired with display text.
        ''' </summary>
        Public Property Instruments As List(Of Lookups.StandardComboBoxItem)
    End Class
End Namespace
