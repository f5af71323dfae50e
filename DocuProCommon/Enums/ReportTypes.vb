Namespace Enums
    Public Enum ReportTypes
        ''' <summary>
        ''' None is 0, so InstrumentForm.ReportType is None until it is set.
        ''' </summary>
        None
        CPLRenewalForms
        BusinessRegistrationRenewalForms
        BusinessRegistrationForms
    End Enum
End Namespace
