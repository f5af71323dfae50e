Namespace Entities
    Public Class MarriageRaceEntity
        Public Property MarriageRaceId As Integer
        Public Property Description As String
        ''' <summary>The code that the state's export takes; Nothing when the race is not exported.</summary>
        Public Property ExportValue As Integer?
        Public Property Active As Boolean
    End Class
End Namespace
