Namespace Criteria
    Public Class MarriageRaceCriteria
        ''' <summary>
        ''' A nullable id beside a description string; either can be left unset.
        ''' </summary>
        Public Property MarriageRaceId As Integer?
        Public Property RaceDescription As String
    End Class
End Namespace
