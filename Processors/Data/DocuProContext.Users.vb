Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Users Sets "
    Public Property Departments As DbSet(Of Department)
    Public Property UserDepartments As DbSet(Of UserDepartment)
    Public Property UserEmailAddresses As DbSet(Of EmailAddress)
    Public Property DepartmentInstruments As DbSet(Of DepartmentInstrument)
    Public Property Checkouts As DbSet(Of CheckOutItem)
    Public Property FieldOptions As DbSet(Of FieldOption)
#End Region
    Private Sub _ConfigureUsers(modelBuilder As ModelBuilder)
        ' The instruments area sets this key too; twice is harmless.
        modelBuilder.Entity(Of CheckOutItem)().Ignore(Function(x) x.UserName).HasKey(Function(x) x.CheckoutId)
    End Sub
End Class
End Namespace
