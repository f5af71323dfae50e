Imports DocuProCommon.Enums

Namespace Reports.Criteria
    Public Class BirthDeathRecordsReportCriteria
        ''' <summary>Both kinds when not set.</summary>
        Public Property RecordType As BirthDeathRecordTypes?
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        ''' <summary>Last names that start with this, when set.</summary>
        Public Property LastName As String
    End Class
End Namespace
