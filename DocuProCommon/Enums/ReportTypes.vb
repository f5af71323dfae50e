Namespace Enums
    Public Enum ReportTypes
        FeeAndReception = 1
        Receipt = 2
        Index = 3
        RevenueSummary = 4
        Adjustment = 5
    End Enum
End Namespace
