Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Customers Sets "
    Public Property Customers As DbSet(Of CustomerEntity)
    ''' <summary>
    ''' CustomerGroup and CustomerAccountEntry need no mapping because their keys follow the
    ''' type-name-plus-Id convention.
    ''' </summary>
    Public Property CustomerGroups As DbSet(Of CustomerGroup)
    Public Property CustomerGroupMembers As DbSet(Of CustomerGroupMember)
    Public Property CustomerAccountEntries As DbSet(Of CustomerAccountEntry)
    Public Property Parties As DbSet(Of Party)
    Public Property MarriagePartyRaces As DbSet(Of MarriagePartyRacesEntity)
#End Region
    Private Sub _ConfigureCustomers(modelBuilder As ModelBuilder)
        ' The convention would look for CustomerEntityId, so the key is named here.
        modelBuilder.Entity(Of CustomerEntity)().HasKey(Function(x) x.CustomerId)
        ' A membership has no id of its own; the pair is the key, so each pair appears once, and
        ' AddCustomerGroup's ON CONFLICT depends on that.
        modelBuilder.Entity(Of CustomerGroupMember)().HasKey(Function(x) New With {x.CustomerId, x.GroupId})
        ' Party's Name is neither read from nor written to any column.
        modelBuilder.Entity(Of Party)().Ignore(Function(x) x.Name)
        modelBuilder.Entity(Of MarriagePartyRacesEntity)().HasKey(Function(x) x.MarriagePartyRaceId)
    End Sub
End Class
End Namespace
