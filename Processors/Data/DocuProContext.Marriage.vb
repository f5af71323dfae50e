Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property MarriageGenders As DbSet(Of MarriageGenderEntity)
    Public Property MarriageRaces As DbSet(Of MarriageRaceEntity)
    Public Property MarriageEndReasons As DbSet(Of MarriageEndReasonEntity)
    Public Property MarriageStates As DbSet(Of MarriageStateEntity)
    Public Property MarriageStateFields As DbSet(Of MarriageStateFieldEntity)
    Public Property MarriageLicenses As DbSet(Of MarriageLicense)
    Public Property RecordSyncQueues As DbSet(Of RecordSyncQueueEntity)
    Public Property IDocSyncHistories As DbSet(Of IDocSyncHistory)

    Private Sub _ConfigureMarriage(modelBuilder As ModelBuilder)
        modelBuilder.Entity(Of MarriageGenderEntity)().HasKey(Function(x) x.MarriageGenderId)
        modelBuilder.Entity(Of MarriageRaceEntity)().HasKey(Function(x) x.MarriageRaceId)
        modelBuilder.Entity(Of MarriageEndReasonEntity)().HasKey(Function(x) x.MarriageEndReasonId)
        modelBuilder.Entity(Of MarriageStateEntity)().HasKey(Function(x) x.MarriageStateId)
        modelBuilder.Entity(Of MarriageStateFieldEntity)().HasKey(Function(x) x.MarriageStateFieldId)
        modelBuilder.Entity(Of RecordSyncQueueEntity)().HasKey(Function(x) x.RecordSyncQueueId)
    End Sub
End Class
End Namespace
