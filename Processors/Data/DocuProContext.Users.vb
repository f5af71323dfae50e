Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property Departments As DbSet(Of Department)
    ''' <summary>
    ''' UserDepartment is keyed by convention through UserDepartmentId. DepartmentProcessor joins
    ''' through this set and deletes from it.
    ''' </summary>
    Public Property UserDepartments As DbSet(Of UserDepartment)
    Public Property UserEmailAddresses As DbSet(Of EmailAddress)
    Public Property DepartmentInstruments As DbSet(Of DepartmentInstrument)
    Public Property Checkouts As DbSet(Of CheckOutItem)
    Public Property FieldOptions As DbSet(Of FieldOption)
    Private Sub _ConfigureUsers(modelBuilder As ModelBuilder)
        ' UserName is not stored, so it has no column. CheckoutId is named explicitly because the
        ' type is CheckOutItem.
        modelBuilder.Entity(Of CheckOutItem)().Ignore(Function(x) x.UserName).HasKey(Function(x) x.CheckoutId)
    End Sub
End Class
End Namespace
