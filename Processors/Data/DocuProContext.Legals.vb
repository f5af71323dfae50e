Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Legals Sets "
    Public Property Legals As DbSet(Of Legal)
    Public Property Cities As DbSet(Of CityEntity)
    Public Property Subdivisions As DbSet(Of SubdivisionEditItem)
    Public Property TownshipRangeSections As DbSet(Of TownshipRangeSectionEntity)
    Public Property TorrensCertificates As DbSet(Of TorrensCertificateEntity)
    ''' <summary>
    ''' TorrensCertificateType gets no explicit key because its TorrensCertificateTypeId follows
    ''' EF's type-name-plus-Id convention.
    ''' </summary>
    Public Property TorrensCertificateTypes As DbSet(Of TorrensCertificateType)
#End Region
    Private Sub _ConfigureLegals(modelBuilder As ModelBuilder)
        ' Ignore keeps Subdivisions out of the model, so EF neither loads nor saves it and infers
        ' no relationship from it.
        modelBuilder.Entity(Of CityEntity)().Ignore(Function(x) x.Subdivisions).HasKey(Function(x) x.CityId)
        ' CityName is also left unmapped, so it has no column and EF never reads it from the
        ' database.
        modelBuilder.Entity(Of SubdivisionEditItem)().Ignore(Function(x) x.CityName).HasKey(Function(x) x.SubdivisionId)
        modelBuilder.Entity(Of TownshipRangeSectionEntity)().HasKey(Function(x) x.TownshipRangeSectionId)
        modelBuilder.Entity(Of TorrensCertificateEntity)().HasKey(Function(x) x.TorrensCertificateId)
    End Sub
End Class
End Namespace
