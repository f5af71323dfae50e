Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Titles Sets "
    Public Property TitleMakes As DbSet(Of TitleMakeEntity)
    Public Property TitleBodies As DbSet(Of TitleBody)
    Public Property BrandCodes As DbSet(Of BrandCode)
    Public Property Titles As DbSet(Of Title)
    Public Property TitleBrands As DbSet(Of TitleBrand)
    Public Property TitleLiens As DbSet(Of TitleLienRecord)
#End Region

    Private Sub _ConfigureTitles(modelBuilder As ModelBuilder)
        modelBuilder.Entity(Of TitleMakeEntity)().HasKey(Function(x) x.TitleMakeId)
        modelBuilder.Entity(Of TitleBrand)().HasKey(Function(x) New With {x.TitleId, x.BrandCodeId})
        modelBuilder.Entity(Of TitleLienRecord)().HasKey(Function(x) x.TitleLienId)
    End Sub
End Class
End Namespace
