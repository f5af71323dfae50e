Imports DocuProCommon.Enums

Namespace Reports.Criteria
    ''' <summary>
    ''' All four criteria may be left as Nothing; the record type is an optional enum value.
    ''' </summary>
    Public Class BirthDeathRecordsReportCriteria
        Public Property RecordType As BirthDeathRecordTypes?
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property LastName As String
    End Class
End Namespace
