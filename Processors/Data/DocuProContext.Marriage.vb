Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property MarriageGenders As DbSet(Of MarriageGenderEntity)
    Public Property MarriageRaces As DbSet(Of MarriageRaceEntity)
    Public Property MarriageEndReasons As DbSet(Of MarriageEndReasonEntity)
    Public Property MarriageStates As DbSet(Of MarriageStateEntity)
    Public Property MarriageStateFields As DbSet(Of MarriageStateFieldEntity)
    ''' <summary>
    ''' MarriageLicense and IDocSyncHistory stay out of the loop below because their
    ''' MarriageLicenseId and IDocSyncHistoryId keys follow EF's convention.
    ''' </summary>
    Public Property MarriageLicenses As DbSet(Of MarriageLicense)
    Public Property RecordSyncQueues As DbSet(Of RecordSyncQueueEntity)
    Public Property IDocSyncHistories As DbSet(Of IDocSyncHistory)

    Private Sub _ConfigureMarriage(modelBuilder As ModelBuilder)
        ' Each key is the type's name with Id for Entity: MarriageRaceEntity -> MarriageRaceId.
        For Each type In {GetType(MarriageGenderEntity), GetType(MarriageRaceEntity), GetType(MarriageEndReasonEntity), GetType(MarriageStateEntity), GetType(MarriageStateFieldEntity), GetType(RecordSyncQueueEntity)}
            ' The non-generic overloads take the type and the key's property name as a string. For
            ' example, MarriageStateFieldEntity gives MarriageStateFieldId. Renaming such a key
            ' property makes model building fail at run time instead of being caught earlier.
            modelBuilder.Entity(type).HasKey(type.Name.Replace("Entity", "Id"))
        Next
    End Sub
End Class
End Namespace
