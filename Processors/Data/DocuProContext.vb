Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The one DbContext of the program. The schema itself comes from the numbered scripts under
''' Migrations; this only maps the stored types onto those tables (snake_case names). Each area
''' keeps its DbSets and keys in a partial file of its own, hooked in through the partial methods
''' below.
''' </summary>
Namespace Data
Partial Public Class DocuProContext
    Inherits DbContext

#Region " Constructor(s) "
    ''' <summary>
    ''' A shared constructor runs once, before the first context is created. The switch is therefore
    ''' in place before any context here opens a connection.
    ''' </summary>
    Shared Sub New()
        ' The services hand over local Date values, which Npgsql refuses for timestamptz columns.
        AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", True)
    End Sub

    ''' <summary>
    ''' The constructor takes no DbContextOptions, so OnConfiguring is the only place where the
    ''' provider and connection are chosen.
    ''' </summary>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub
#End Region
#Region " Private Class Members "
    Private ReadOnly _connectionString As String
#End Region
#Region " Sets "
    ''' <summary>
    ''' EF names each table after its DbSet property, and the snake-case convention turns these into
    ''' names such as options and users. Raw SQL in the processors relies on those names, so
    ''' renaming a set changes the table EF looks for.
    ''' </summary>
    Public Property Options As DbSet(Of DocuProOption)
    Public Property Users As DbSet(Of UserEntity)
    Public Property Roles As DbSet(Of Role)
    Public Property UserRoles As DbSet(Of UserRole)
    Public Property SecurityKeys As DbSet(Of SecurityKey)
    Public Property RoleSecurityKeys As DbSet(Of RoleSecurityKey)
    Public Property States As DbSet(Of StateEntity)
    Public Property ZipCodes As DbSet(Of ZipCodeEntity)
    Public Property ExportProfiles As DbSet(Of ExportProfile)
    Public Property EventLogs As DbSet(Of EventLogEntity)
    Public Property ErrorLogs As DbSet(Of ErrorLogEntity)
    Public Property Workstations As DbSet(Of Workstation)
    Public Property ServerInfos As DbSet(Of ServerInfo)
    Public Property DefaultZooms As DbSet(Of DefaultZoom)
    Public Property Registrars As DbSet(Of Registrar)
    Public Property MenuItemShortcuts As DbSet(Of DocuProCommon.POCO.MenuItemShortcut)
    Public Property Licenses As DbSet(Of License)
#End Region
#Region " Protected Methods "
    ''' <summary>
    ''' Runs for every new context, and each time reads the connection string that the constructor
    ''' kept.
    ''' </summary>
    Protected Overrides Sub OnConfiguring(optionsBuilder As DbContextOptionsBuilder)
        ' The snake-case convention applies to tables, columns and keys. DepartmentId becomes
        ' department_id and NextAvailableDocumentNumber becomes next_available_document_number,
        ' which is what the hand-written SQL in the processors expects.
        optionsBuilder.UseNpgsql(_connectionString).UseSnakeCaseNamingConvention()
    End Sub

    ''' <summary>
    ''' EF builds the model once per context type and caches it. This method and the hooks it calls
    ''' run on first use, not for each context.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As ModelBuilder)
        modelBuilder.Entity(Of DocuProOption)().HasKey(Function(x) x.OptionId)
        modelBuilder.Entity(Of UserEntity)().HasKey(Function(x) x.UserId)
        ' These two composite keys let a user hold a role once and a role hold a security key
        ' once; neither link class has an id.
        modelBuilder.Entity(Of UserRole)().HasKey(Function(x) New With {x.UserId, x.RoleId})
        modelBuilder.Entity(Of RoleSecurityKey)().HasKey(Function(x) New With {x.RoleId, x.SecurityKeyId})
        modelBuilder.Entity(Of StateEntity)().HasKey(Function(x) x.StateId)
        ' The zip code itself is the key, as a workstation's name is below, so each value can be
        ' stored only once.
        modelBuilder.Entity(Of ZipCodeEntity)().HasKey(Function(x) x.ZipCode)
        modelBuilder.Entity(Of EventLogEntity)().HasKey(Function(x) x.EventLogId)
        modelBuilder.Entity(Of ErrorLogEntity)().HasKey(Function(x) x.ErrorLogId)
        modelBuilder.Entity(Of Workstation)().HasKey(Function(x) x.Name)
        ' The key allows one zoom per zoom type per workstation name, and the License key below
        ' allows one row per module key.
        modelBuilder.Entity(Of DefaultZoom)().HasKey(Function(x) New With {x.ZoomType, x.Workstation})
        modelBuilder.Entity(Of DocuProCommon.POCO.MenuItemShortcut)().HasKey(Function(x) x.MenuItemShortcutId)
        modelBuilder.Entity(Of License)().HasKey(Function(x) x.ModuleKey)
        ' Each area hook adds the keys and relationships from its own partial file. A partial hook
        ' that has no body in any file does nothing when called.
        _ConfigureUsers(modelBuilder)
        _ConfigureInstruments(modelBuilder)
        _ConfigureDocuments(modelBuilder)
        _ConfigureReceipts(modelBuilder)
        _ConfigureCustomers(modelBuilder)
        _ConfigureLegals(modelBuilder)
        _ConfigureReports(modelBuilder)
        _ConfigureTitles(modelBuilder)
        _ConfigureERecording(modelBuilder)
        _ConfigureArchives(modelBuilder)
        _ConfigurePrintQueues(modelBuilder)
        _ConfigureMarriage(modelBuilder)
    End Sub
#End Region
#Region " Area Hooks "
    ' Each area that needs keys or mappings of its own implements its hook in its partial file.
    Partial Private Sub _ConfigureUsers(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureInstruments(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureDocuments(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureReceipts(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureCustomers(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureLegals(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureReports(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureTitles(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureERecording(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureArchives(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigurePrintQueues(modelBuilder As ModelBuilder)
    End Sub
    Partial Private Sub _ConfigureMarriage(modelBuilder As ModelBuilder)
    End Sub
#End Region
End Class
End Namespace
