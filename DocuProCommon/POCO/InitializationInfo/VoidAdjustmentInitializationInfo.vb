Namespace POCO.InitializationInfo
    Public Class VoidAdjustmentInitializationInfo
        ''' <summary>
        ''' A single AdjustmentReceipt, which is Nothing until assigned.
        ''' </summary>
        Public Property VoidReceipt As AdjustmentReceipt
    End Class
End Namespace
