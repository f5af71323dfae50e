Namespace Enums
    ''' <summary>
    ''' The kind of report a report definition lays out. Stored as its number.
    ''' </summary>
    Public Enum ReportTypes
        None = 0
        CPLRenewalForms = 1
        BusinessRegistrationRenewalForms = 2
        BusinessRegistrationForms = 3
    End Enum
End Namespace
