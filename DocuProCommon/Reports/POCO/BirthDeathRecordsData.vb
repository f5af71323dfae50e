Imports DocuProCommon.Enums

Namespace Reports.POCO
    ''' <summary>
    ''' One birth or death record row for the report; RecordType tells which, and the nullable date,
    ''' age and marital status type may be Nothing. Marital status is held as an id, not as text.
    ''' </summary>
    Public Class BirthDeathRecordsData
        Public Property BirthDeathRecordId As Integer
        Public Property RecordType As BirthDeathRecordTypes
        Public Property DocumentNumber As String
        Public Property LastName As String
        Public Property FirstName As String
        Public Property EventDate As Date?
        Public Property Place As String
        Public Property Sex As String
        Public Property Age As Integer?
        Public Property MaritalStatusTypeId As Integer?
        Public Property SpouseName As String
        Public Property Cause As String
    End Class
End Namespace
