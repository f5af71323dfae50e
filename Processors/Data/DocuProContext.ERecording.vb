Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property EVendors As DbSet(Of EVendor)
    Public Property StandardEVendors As DbSet(Of StandardEVendor)
    Public Property ERejectionReasons As DbSet(Of ERejectionReason)
    Public Property EPackages As DbSet(Of EPackage)
    Public Property EPackageImages As DbSet(Of EPackageImage)
    Public Property EPackageRejections As DbSet(Of EPackageRejectionEntity)
    Private Sub _ConfigureERecording(modelBuilder As ModelBuilder)
        ' A standard vendor is keyed by its Code, so each code can appear only once and Find takes
        ' the code.
        modelBuilder.Entity(Of StandardEVendor)().HasKey(Function(x) x.Code)
        ' The key is named because the convention would expect EPackageRejectionEntityId.
        modelBuilder.Entity(Of EPackageRejectionEntity)().HasKey(Function(x) x.EPackageRejectionId)
    End Sub
End Class
End Namespace
