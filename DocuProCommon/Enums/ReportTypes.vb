Namespace Enums
    Public Enum ReportTypes
        FeeAndReception = 1
        Receipt = 2
        Index = 3
        RevenueSummary = 4
        Adjustment = 5
        BusinessRegistration = 6
        CPLRenewal = 7
        DeathAbstract = 8
    End Enum
End Namespace
