Imports DocuProCommon.Enums

Namespace Arguments
    ''' <summary>
    ''' Holds the fields of one event log entry except the id and date-time, which EventLogEntity
    ''' adds.
    ''' </summary>
    Public Class EventLogArgs
        Public Property Title As String
        Public Property Details As String
        Public Property ItemId As Integer
        Public Property ItemType As EventItemTypes
        Public Property UserId As Integer
        Public Property Workstation As String
    End Class
End Namespace
