Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property TitleMakes As DbSet(Of TitleMakeEntity)
    Public Property BrandCodes As DbSet(Of BrandCode)
    ''' <summary>
    ''' Title and BrandCode need no mapping because TitleId and BrandCodeId follow EF's key
    ''' convention.
    ''' </summary>
    Public Property Titles As DbSet(Of Title)
    Public Property TitleLiens As DbSet(Of Lien)

    Private Sub _ConfigureTitles(modelBuilder As ModelBuilder)
        ' TitleMakeId must be named because of the Entity suffix on the type.
        modelBuilder.Entity(Of TitleMakeEntity)().HasKey(Function(x) x.TitleMakeId)
    End Sub
End Class
End Namespace
