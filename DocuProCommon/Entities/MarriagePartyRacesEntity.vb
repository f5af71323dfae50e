Namespace Entities
    ''' <summary>
    ''' Links one party id to one race id, so a party with several races needs several rows.
    ''' </summary>
    Public Class MarriagePartyRacesEntity
        Public Property MarriagePartyRaceId As Integer
        Public Property PartyId As Integer
        Public Property RaceId As Integer
    End Class
End Namespace
