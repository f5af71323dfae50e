Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Archive Sets "
    Public Property HistoricalIndexListings As DbSet(Of HistoricalIndexListingEntity)
    Public Property HistoricalIndexImages As DbSet(Of HistoricalIndexImageEntity)
    Public Property BookVaults As DbSet(Of BookVaultEntity)
    Public Property BookVaultImages As DbSet(Of BookVaultImageEntity)
#End Region
#Region " Archive Mapping "
    Private Sub _ConfigureArchives(modelBuilder As ModelBuilder)
        ' Each key is named here because EF's convention looks only for Id or the type name plus
        ' Id, such as HistoricalIndexListingEntityId.
        modelBuilder.Entity(Of HistoricalIndexListingEntity)().HasKey(Function(x) x.HistoricalIndexId)
        ' With HistoricalIndexId as the image table's own key, there can be at most one image row
        ' per index id; the same holds for book vault images below.
        modelBuilder.Entity(Of HistoricalIndexImageEntity)().HasKey(Function(x) x.HistoricalIndexId)
        modelBuilder.Entity(Of BookVaultEntity)().HasKey(Function(x) x.BookVaultId)
        modelBuilder.Entity(Of BookVaultImageEntity)().HasKey(Function(x) x.BookVaultId)
    End Sub
#End Region
End Class
End Namespace
