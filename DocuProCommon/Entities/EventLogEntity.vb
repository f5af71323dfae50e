Imports DocuProCommon.Enums

Namespace Entities
    ''' <summary>
    ''' The EventLogArgs fields plus an id and a date-time; UserId here is a plain Integer, unlike
    ''' ErrorLogEntity's nullable one.
    ''' </summary>
    Public Class EventLogEntity
        Public Property EventLogId As Integer
        Public Property Title As String
        Public Property Details As String
        Public Property ItemId As Integer
        Public Property ItemType As EventItemTypes
        Public Property EventDateTime As DateTime
        Public Property UserId As Integer
        Public Property Workstation As String
    End Class
End Namespace
