Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
    Public Property ReportDefinitions As DbSet(Of ReportDefinitionRow)
    Public Property BusinessRegistrations As DbSet(Of BusinessRegistrationReportItem)
    Public Property ConcealedPistolLicenses As DbSet(Of CPLRenewalReportItem)
    Public Property BirthDeathRecords As DbSet(Of BirthDeathRecordsData)
    ''' <summary>
    ''' MaritalStatusType needs no mapping because its MaritalStatusTypeId follows EF's key
    ''' convention.
    ''' </summary>
    Public Property MaritalStatusTypes As DbSet(Of MaritalStatusType)
    Private Sub _ConfigureReports(modelBuilder As ModelBuilder)
        ' The Row suffix takes ReportDefinitionId outside the type-name-plus-Id convention, so the
        ' key is named here. CplId and the other key are named explicitly for the same reason.
        modelBuilder.Entity(Of ReportDefinitionRow)().HasKey(Function(x) x.ReportDefinitionId)
        modelBuilder.Entity(Of BusinessRegistrationReportItem)().HasKey(Function(x) x.BusinessRegistrationId)
        modelBuilder.Entity(Of CPLRenewalReportItem)().HasKey(Function(x) x.CplId)
        modelBuilder.Entity(Of BirthDeathRecordsData)().HasKey(Function(x) x.BirthDeathRecordId)
    End Sub
End Class
End Namespace
