' Exposes utility operations (options, encryption, name splitting, page ranges, zip codes and
' states, export profiles, menu items, licensing and database maintenance) as thin wrappers over a
' UtilitiesProcessor, plus a start-page initializer that also consults a SecurityProcessor. Both
' processors sit behind Lazy fields set up by either constructor, so neither is built until a
' method first reads its Value. The security processor is read only by
' GetStartPageInitializationInfo, so only that method builds it. The connection string is fixed at
' construction and decides which processor constructor runs. Some methods check their arguments
' before forwarding; the rest pass them through unchanged.
Imports DocuProCommon
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Criteria
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.ReportEntities
Imports DocuProCommon.Reports.Results
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.POCO.InitializationInfo
Imports Processors

''' <summary>
''' Each instance owns its own pair of lazily built processors, so two service instances never share
''' a processor.
''' </summary>
Public Class UtilitiesService
#Region " Constructor(s) "
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New()
        ' Without a connection string, _connectionString keeps its String.Empty initializer, so
        ' the lazy factories later pick the processors' parameterless constructors.
        Call _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New(connectionString As String)
        ' A null, empty or whitespace value behaves like the parameterless constructor, because
        ' the factories test it with String.IsNullOrWhiteSpace only when a processor is first
        ' needed.
        _connectionString = connectionString
        Call _InitializeProcessors()
    End Sub
#End Region
#Region " Private Class Members "
    ''' <summary>
    ''' These fields are not ReadOnly because they are assigned inside _InitializeProcessors rather
    ''' than directly in a constructor. Any new constructor must call that method, or every public
    ''' method dereferences a Nothing Lazy.
    ''' </summary>
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    Private _securityProcessor As Lazy(Of SecurityProcessor)
    ''' <summary>
    ''' ReadOnly, so the value the factories read on first use is always the one set at
    ''' construction.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty
#End Region
#Region " Public Methods "
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddEventLog(eventLogArgs As EventLogArgs)
        _utilitiesProcessor.Value.AddEventLog(eventLogArgs)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddZipCode(zipCodeEntity As ZipCodeEntity)
        _utilitiesProcessor.Value.AddZipCode(zipCodeEntity)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub BackupDatabase(uncInstallPath As String, databaseName As String, docuproVersion As String)
        _utilitiesProcessor.Value.BackupDatabase(uncInstallPath, databaseName, docuproVersion)
    End Sub
    ''' <summary>
    ''' No argument checks here; username and password default to empty strings and are forwarded
    ''' unchanged together with the integrated-security flag.
    ''' </summary>
    Public Function CreateConnectionString(server As String, database As String, useIntegratedSecurity As Boolean, Optional username As String = "", Optional password As String = "") As String
        Return _utilitiesProcessor.Value.CreateConnectionString(server, database, useIntegratedSecurity, username, password)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function CopyExportProfile(copyExportProfileArgs As CopyExportProfileArgs) As Integer
        Return _utilitiesProcessor.Value.CopyExportProfile(copyExportProfileArgs)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub DeleteExportProfile(profileId As Integer)
        _utilitiesProcessor.Value.DeleteExportProfile(profileId)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DecryptString(encryptedString As String) As String
        ' The guard runs before .Value, so the processor is not created until the input has passed
        ' validation.
        Core.Argument.IsNotNullOrWhiteSpace(encryptedString, "encryptedString")
        Return _utilitiesProcessor.Value.DecryptString(encryptedString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DoesExportProfileExistForWorkstation(profileName As String, workstationName As String) As Boolean
        Return _utilitiesProcessor.Value.DoesExportProfileExistForWorkstation(profileName, workstationName)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DoesOptionExist(criteria As OptionCriteria) As Boolean
        Return _utilitiesProcessor.Value.DoesOptionExist(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function EncryptString(stringToEncrypt As String) As String
        ' Unlike DecryptString, no guard is applied, so blank input goes straight to the
        ' processor.
        Return _utilitiesProcessor.Value.EncryptString(stringToEncrypt)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetAvailableMenuItems(ByVal userID As Long, ByVal serverName As String, ByVal databaseName As String) As List(Of DocuProCommon.POCO.MenuItemShortcut)
        ' Forwards to the processor's GetAvailableMenuItemsText; the public name differs from the
        ' processor method it calls.
        Return _utilitiesProcessor.Value.GetAvailableMenuItemsText(userID, serverName, databaseName)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetBooleanOption(criteria As OptionCriteria) As Boolean
        ' Criteria is checked before its OptionKey is read, so a null criteria reaches the first
        ' guard instead of being dereferenced by the second.
        Core.Argument.IsNotNull(criteria, "criteria")
        Core.Argument.IsNotNullOrWhiteSpace(criteria.OptionKey, "criteria.optionKey")
        Return _utilitiesProcessor.Value.GetBooleanOption(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetPendingDBUpdatesList() As List(Of DocuProCommon.POCO.DBUpdate)
        Return _utilitiesProcessor.Value.GetPendingDBUpdatesList()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetPendingMigrationsCount() As Integer
        Return _utilitiesProcessor.Value.GetPendingMigrationsCount()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetNumberOfMigrationsRan() As Integer
        Return _utilitiesProcessor.Value.GetNumberOfMigrationsRan
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetOption(criteria As OptionCriteria) As String
        ' Same two-step check as GetBooleanOption: first the criteria object, then its OptionKey.
        Core.Argument.IsNotNull(criteria, "criteria")
        Core.Argument.IsNotNullOrWhiteSpace(criteria.OptionKey, "criteria.optionKey")
        Return _utilitiesProcessor.Value.GetOption(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetFirstNameFromFullNameString(ByVal fullName As String, ByVal nameFormat As DocuProCommon.Enums.NameFormats) As String
        Return _utilitiesProcessor.Value.GetFirstNameFromFullNameString(fullName, nameFormat)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetLastNameFromFullNameString(ByVal fullName As String, ByVal nameFormat As DocuProCommon.Enums.NameFormats) As String
        Return _utilitiesProcessor.Value.GetLastNameFromFullNameString(fullName, nameFormat)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetMenuItemTypeFromDescription(ByVal shortcutText As String) As DocuProCommon.Enums.MenuItemTypes
        Return _utilitiesProcessor.Value.GetMenuItemTypeFromDescription(shortcutText)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetMiddleNameFromFullNameString(ByVal fullName As String, ByVal nameFormat As DocuProCommon.Enums.NameFormats) As String
        Return _utilitiesProcessor.Value.GetMiddleNameFromFullNameString(fullName, nameFormat)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetSuffixFromFullNameString(ByVal fullName As String, ByVal nameFormat As DocuProCommon.Enums.NameFormats) As String
        Return _utilitiesProcessor.Value.GetSuffixFromFullNameString(fullName, nameFormat)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetGlobalOption(optionKey As String) As String
        ' Unlike GetOption, the key is a bare string and is forwarded with no validation here.
        Return _utilitiesProcessor.Value.GetGlobalOption(optionKey)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetOverrideDaysRemaining() As Integer
        Return _utilitiesProcessor.Value.GetOverrideDaysRemaining()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetPageRangeDisplayString(pages As List(Of Integer)) As String
        Return _utilitiesProcessor.Value.GetPageRangeDisplayString(pages)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DoesDatabaseHaveRecordSyncQueueTables() As Boolean
        Return _utilitiesProcessor.Value.DoesDatabaseHaveRecordSyncQueueTables()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetDefaultZoom(ByVal zoomType As DocuProCommon.Enums.DefaultZoomTypes, ByVal workstation As String) As String
        Return _utilitiesProcessor.Value.GetDefaultZoom(zoomType, workstation)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetExportProfileComboBoxItems(criteria As ExportProfileCriteria) As List(Of DocuProCommon.POCO.Lookups.StandardComboBoxItem)
        Return _utilitiesProcessor.Value.GetExportProfileComboBoxItems(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetServerDateAndTime() As DateTime
        Return _utilitiesProcessor.Value.GetServerDateAndTime()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Function GetStartPageInitializationInfo(userID As Integer) As StartPageInitializationInfo
        Core.Argument.IsNotNullOrWhiteSpace(userID, "userId")
        ' One OptionCriteria is reused for every lookup and only its OptionKey changes. Each
        ' GetOption or GetBooleanOption call must come directly after its own key is assigned,
        ' because the call reads whatever key is set at that moment.
        Dim criteria As New OptionCriteria()
        Dim startPageInitializationInfo As New StartPageInitializationInfo
        criteria.OptionKey = "assessor_tab_label"
        Dim assessorLabel As String = _utilitiesProcessor.Value.GetOption(criteria)
        criteria.OptionKey = "max_locate_docs"
        Dim maxDocs As String = _utilitiesProcessor.Value.GetOption(criteria)
        criteria.OptionKey = "legal_custom1_label"
        Dim customLegalLabel1 As String = _utilitiesProcessor.Value.GetOption(criteria)
        criteria.OptionKey = "legal_custom2_label"
        Dim customLegalLabel2 As String = _utilitiesProcessor.Value.GetOption(criteria)
        criteria.OptionKey = "legal_custom3_label"
        Dim customLegalLabel3 As String = _utilitiesProcessor.Value.GetOption(criteria)
        ' These two reads are the only place the security processor's Lazy is evaluated, so the
        ' first start-page request is what builds it. The permission keys are passed as literal
        ' strings.
        startPageInitializationInfo.CanViewRestrictedDocuments = _securityProcessor.Value.IsUserAuthorized(userID, "view_res")
        startPageInitializationInfo.CanViewNonValidatedDocuments = _securityProcessor.Value.IsUserAuthorized(userID, "view_nonvalidated")
        ' Blank or missing option values fall back to fixed labels; for example, an empty
        ' assessor_tab_label yields "Assessor Number".
        startPageInitializationInfo.AssessorLabel = If(String.IsNullOrWhiteSpace(assessorLabel), "Assessor Number", assessorLabel)
        ' maxDocs is used only when it is non-blank and converts to at least 50; otherwise the
        ' result is 400. For example, "120" gives 120, "30" gives 400, and "" gives 400 without
        ' reaching CInt, because AndAlso short-circuits. A non-numeric value makes CInt throw
        ' InvalidCastException.
        startPageInitializationInfo.MaxRecords = If(Not String.IsNullOrWhiteSpace(maxDocs) AndAlso CInt(maxDocs) >= 50, CInt(maxDocs), 400)
        ' Same fallback pattern as the assessor label, with "Custom 1", "Custom 2" and "Custom 3"
        ' as the defaults for the three legal labels.
        startPageInitializationInfo.CustomLegalLabel1 = If(String.IsNullOrWhiteSpace(customLegalLabel1), "Custom 1", customLegalLabel1)
        startPageInitializationInfo.CustomLegalLabel2 = If(String.IsNullOrWhiteSpace(customLegalLabel2), "Custom 2", customLegalLabel2)
        startPageInitializationInfo.CustomLegalLabel3 = If(String.IsNullOrWhiteSpace(customLegalLabel3), "Custom 3", customLegalLabel3)
        ' The visibility flags take the processor's Boolean result directly, with no default
        ' applied here, unlike the labels above.
        criteria.OptionKey = "show_custom1"
        startPageInitializationInfo.ShowCustomLegalLabel1 = _utilitiesProcessor.Value.GetBooleanOption(criteria)
        criteria.OptionKey = "show_custom2"
        startPageInitializationInfo.ShowCustomLegalLabel2 = _utilitiesProcessor.Value.GetBooleanOption(criteria)
        criteria.OptionKey = "show_custom3"
        startPageInitializationInfo.ShowCustomLegalLabel3 = _utilitiesProcessor.Value.GetBooleanOption(criteria)
        Return startPageInitializationInfo
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetStatesForSelection(includeBlankEntry As Boolean) As List(Of DocuProCommon.POCO.Lookups.StandardComboBoxItem)
        Return _utilitiesProcessor.Value.GetStatesForSelection(includeBlankEntry)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetStatesForSelection_AbbreviationAndName(includeBlankEntry As Boolean) As List(Of DocuProCommon.POCO.Lookups.StateDropDownItem)
        Return _utilitiesProcessor.Value.GetStatesForSelection_AbbreviationAndName(includeBlankEntry)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetZipCodeEntity(zipCode As String) As ZipCodeEntity
        Return _utilitiesProcessor.Value.GetZipCodeEntity(zipCode)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function Hash(textToEncrypt As String) As String
        Return _utilitiesProcessor.Value.Hash(textToEncrypt)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function InterpretPageRange(printRange As String, maxPages As Integer) As List(Of Integer)
        Return _utilitiesProcessor.Value.InterpretPageRange(printRange, maxPages)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function IsLicensedFor(moduleKey As String, server As String, database As String) As Boolean
        Return _utilitiesProcessor.Value.IsLicensedFor(moduleKey, server, database)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function ParsePrintRangeStringIntoPagesToPrint(printRange As String, maxPages As Integer) As DocuProCommon.POCO.ParsePrintRangeResults
        ' Takes the same printRange and maxPages pair as InterpretPageRange, but returns a
        ' ParsePrintRangeResults object instead of a plain page list.
        Return _utilitiesProcessor.Value.ParsePrintRangeStringIntoPagesToPrint(printRange, maxPages)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetStateEntity(criteria As StateCriteria) As StateEntity
        Return _utilitiesProcessor.Value.GetStateEntity(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub PerformDatabaseMigrations()
        _utilitiesProcessor.Value.PerformDatabaseMigrations()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub RebuildDatabaseIndexes()
        _utilitiesProcessor.Value.RebuildDatabaseIndexes()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub SaveDefaultZoom(ByVal zoomType As DocuProCommon.Enums.DefaultZoomTypes, ByVal machineName As String, ByVal defaultZoom As String)
        _utilitiesProcessor.Value.SaveDefaultZoom(zoomType, machineName, defaultZoom)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub SaveZipCode(zipCodeEntity As ZipCodeEntity)
        _utilitiesProcessor.Value.SaveZipCode(zipCodeEntity)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub SetOption(criteria As OptionCriteria)
        ' Same null-then-key check as GetOption, so a blank key never reaches the processor's
        ' write.
        Core.Argument.IsNotNull(criteria, "criteria")
        Core.Argument.IsNotNullOrWhiteSpace(criteria.OptionKey, "criteria.optionKey")
        _utilitiesProcessor.Value.SetOption(criteria)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function TestDatabaseConnection(server As String, database As String) As Boolean
        Core.Argument.IsNotNull(server, "server")
        ' server gets only the null guard, while database gets the stricter not-null-or-whitespace
        ' guard.
        Core.Argument.IsNotNullOrWhiteSpace(database, "database")
        Return _utilitiesProcessor.Value.TestDatabaseConnection(server, database)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateDocuProServerInfo(ByVal args As DocuProCommon.Arguments.DPServerInfoArgs)
        _utilitiesProcessor.Value.UpdateDocuProServerInfo(args)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateWorkstationDetails(docuProVersion As String)
        Core.Argument.IsNotNullOrWhiteSpace(docuProVersion, "DocuProVersion")
        _utilitiesProcessor.Value.UpdateWorkstationDetails(docuProVersion)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub UpdateDatabase(targetMigration As String)
        ' Unlike PerformDatabaseMigrations, this takes a named target migration, which must be
        ' non-blank before the processor is reached.
        Core.Argument.IsNotNullOrWhiteSpace(targetMigration, "TargetMigration")
        _utilitiesProcessor.Value.UpdateDatabase(targetMigration)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetRegistrarOnDate(targetDate As Date?) As String
        ' targetDate is nullable and is forwarded as-is, including Nothing.
        Return _utilitiesProcessor.Value.GetRegistrarOnDate(targetDate)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetSystemUserID() As Integer
        Return _utilitiesProcessor.Value.GetSystemUserId()
    End Function
#End Region
#Region " Private Methods "
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Sub _InitializeProcessors()
        ' A Lazy(Of T) built with only a factory uses ExecutionAndPublication thread safety, so
        ' each processor is created at most once per service instance, even under concurrent first
        ' calls. If the factory throws, that exception is cached and rethrown on later Value
        ' reads.
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
        _securityProcessor = New Lazy(Of SecurityProcessor)(Function() _LoadSecurityProcessor())
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadSecurityProcessor() As SecurityProcessor
        Return If(String.IsNullOrWhiteSpace(_connectionString), New SecurityProcessor(), New SecurityProcessor(_connectionString))
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        ' A blank connection string selects the parameterless constructor; any other value is
        ' passed through. _LoadSecurityProcessor applies the same rule.
        Return If(String.IsNullOrWhiteSpace(_connectionString), New UtilitiesProcessor(), New UtilitiesProcessor(_connectionString))
    End Function
#End Region
End Class
