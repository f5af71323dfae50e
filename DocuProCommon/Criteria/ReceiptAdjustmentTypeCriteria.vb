Namespace Criteria
    Public Class ReceiptAdjustmentTypeCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeInitialEntry As Boolean
        ''' <summary>
        ''' Starts as an empty string, so it is never Nothing on a new instance.
        ''' </summary>
        Public Property InitialEntryText As String = ""
    End Class
End Namespace
