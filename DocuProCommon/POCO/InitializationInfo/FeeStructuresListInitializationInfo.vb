Namespace POCO.InitializationInfo
    Public Class FeeStructuresListInitializationInfo
        ''' <summary>
        ''' Nests EditFeeInputInitializationInfo beside the fee input and fee structure lists; all
        ''' three start as Nothing.
        ''' </summary>
        Public Property FeeInputInputInitializationInfo As EditFeeInputInitializationInfo
        Public Property FeeInputs As List(Of FeeInput)
        Public Property FeeStructures As List(Of FeeStructure)
    End Class
End Namespace
