Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Npgsql
Imports Processors.Data

''' <summary>
''' Office-wide odds and ends: options, the schema scripts, database upkeep, name and page-range
''' parsing, secrets, lookups of states and zip codes, export profiles, the event log, and the
''' licence check.
''' </summary>
Partial Public Class UtilitiesProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ''' <summary>
    ''' Matched after trailing dots are trimmed and the word is upper-cased, so "Jr." and "jr" both
    ''' count; _SplitName checks only the last word against this list.
    ''' </summary>
    Private Shared ReadOnly _nameSuffixes As String() = {"JR", "SR", "II", "III", "IV", "V", "ESQ", "MD", "PHD"}
    ' Licence keys are RSA signatures over "module|server|database"; only the public half of the
    ' signing key is here, so no key can be made from this code.
    Private Const _licensePublicKey As String =
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAwilAPEi/acONcDoNHDGE" & vbLf &
        "Zn/bD3MDo9wsu0gFXD2g5pZwga9fO/Qqt9gPMVeGs23pmmL6kX5i9Zp680eDAQ2E" & vbLf &
        "mjbxqQAIH59vzSf2O+J6p8Xfm0FXr6IiFvRE3c0ZCuCDpqr8vhVMBtkak42RN4JB" & vbLf &
        "1eOphmTAZRfmxuEPDsXBeOPzz0byRp8o0GyMbjArATOxRTv/eknyYgAtISQJpHFF" & vbLf &
        "99WpEQhTatNLhw8XG/kdkb2ITyhm1xqzIHx/9h1ZsWIa6QDP2nFUfcOT7WHgDyZA" & vbLf &
        "RTcZlYnEScFJlP2Xb709x0Aq95nsRSUg7b5CSB+yFVfgqqrpVf3fsQZa3HMqpyz+" & vbLf &
        "yQIDAQAB" & vbLf &
        "-----END PUBLIC KEY-----"
    ''' <summary>
    ''' Hashed with SHA-256 by _EncryptionKey into the AES key, so changing this text makes every
    ''' string already produced by EncryptString undecryptable.
    ''' </summary>
    Private Const _encryptionPassphrase As String = "DocuPro.UtilitiesProcessor.EncryptString"
#End Region
#Region " Options "
    Public Function GetOption(criteria As OptionCriteria) As String
        Using context = CreateContext()
            ' Copied into locals so the query lambdas capture plain values rather than the
            ' criteria object.
            Dim key As String = criteria.OptionKey
            If criteria.UserId.HasValue Then
                Dim userId As Integer = criteria.UserId.Value
                Dim userRow = context.Options.FirstOrDefault(Function(o) o.OptionKey = key AndAlso o.UserId = userId)
                ' A user row whose value is null returns empty here rather than falling through,
                ' so it hides the global value.
                If userRow IsNot Nothing Then Return If(userRow.OptionValue, String.Empty)
            End If
            Dim globalRow = context.Options.FirstOrDefault(Function(o) o.OptionKey = key AndAlso o.UserId Is Nothing)
            Return If(globalRow?.OptionValue, String.Empty)
        End Using
    End Function

    Public Function GetGlobalOption(optionKey As String) As String
        Return GetOption(New OptionCriteria(optionKey))
    End Function

    ''' <summary>
    ''' Only "1" or "true" in any case, after trimming, reads as true; other non-blank text such as
    ''' "yes" or "0" is false, and blank text gives the criteria's default. Because GetOption falls
    ''' back from the user row to the global row, a user with no row inherits the global setting.
    ''' </summary>
    Public Function GetBooleanOption(criteria As OptionCriteria) As Boolean
        Dim value As String = GetOption(criteria).Trim()
        If value.Length = 0 Then Return criteria.DefaultBooleanValue
        Return value = "1" OrElse String.Equals(value, "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike GetOption, this checks only the exact scope asked for: with a user id, a global row
    ''' alone does not count.
    ''' </summary>
    Public Function DoesOptionExist(criteria As OptionCriteria) As Boolean
        Using context = CreateContext()
            Return _FindOption(context, criteria) IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Upserts the row of the exact scope through _FindOption, the user's when a user id is given
    ''' and the global one otherwise, so a user-level write never touches the global row.
    ''' </summary>
    Public Sub SetOption(criteria As OptionCriteria)
        Using context = CreateContext()
            Dim row = _FindOption(context, criteria)
            If row Is Nothing Then
                row = New DocuProOption With {.OptionKey = criteria.OptionKey, .UserId = criteria.UserId}
                context.Options.Add(row)
            End If
            row.OptionValue = criteria.OptionValue
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Schema "
    ''' <summary>
    ''' Nothing as the target means every pending script runs, in name order.
    ''' </summary>
    Public Sub PerformDatabaseMigrations()
        _ApplyMigrations(Nothing)
    End Sub

    ''' <summary>Applies the pending scripts up to and including the target (its name or number).</summary>
    Public Sub UpdateDatabase(targetMigration As String)
        ' Checked first so an unknown target fails before any script runs; matching follows
        ' _IsMigration, so "0003" names the script 0003_Something.
        If Not _GetMigrationScripts().Any(Function(s) _IsMigration(s.Key, targetMigration)) Then
            Throw New ArgumentException($"No migration is named {targetMigration}.", NameOf(targetMigration))
        End If
        _ApplyMigrations(targetMigration)
    End Sub

    Public Function GetPendingMigrationsCount() As Integer
        Return GetPendingDBUpdatesList().Count
    End Function

    ''' <summary>
    ''' Counts the rows in schema_migrations, which may include names with no embedded script, so it
    ''' need not equal the embedded scripts minus the pending ones.
    ''' </summary>
    Public Function GetNumberOfMigrationsRan() As Integer
        Return _GetAppliedMigrations().Count
    End Function

    Public Function GetPendingDBUpdatesList() As List(Of DBUpdate)
        ' Pending means embedded but not recorded in schema_migrations; recorded names with no
        ' embedded script are ignored and the sorted order of the scripts is kept. Reading the
        ' applied set creates the table when absent, so this works on a fresh database.
        Dim applied = _GetAppliedMigrations()
        Return _GetMigrationScripts().Where(Function(s) Not applied.Contains(s.Key)).
            Select(Function(s) New DBUpdate With {.Name = s.Key, .Script = s.Value}).ToList()
    End Function
#End Region
#Region " Database Upkeep "
    ''' <summary>
    ''' Writes a plain SQL dump of the database under the folder, named with the version and the
    ''' date, and returns its path.
    ''' </summary>
    Public Function BackupDatabase(uncInstallPath As String, databaseName As String, docuproVersion As String) As String
        ' Host, port and user come from this processor's connection string, while the database
        ' dumped is the databaseName argument.
        Dim builder As New NpgsqlConnectionStringBuilder(ConnectionString)
        ' Creates the folder and any missing parents, and does nothing when it already exists.
        Directory.CreateDirectory(uncInstallPath)
        ' The stamp is local time in yyyyMMdd_HHmmss form, giving name_version_stamp.sql.
        Dim fileName As String = Path.Combine(uncInstallPath, $"{databaseName}_{docuproVersion}_{Now:yyyyMMdd_HHmmss}.sql")
        ' Shell execution is off because redirecting standard error and setting environment
        ' variables both require it; pg_dump is then located through the PATH.
        Dim startInfo As New ProcessStartInfo("pg_dump") With {.RedirectStandardError = True, .UseShellExecute = False}
        ' ArgumentList passes each value as its own argument, so spaces in a host, user or path
        ' need no quoting; -f makes pg_dump write the file itself.
        For Each argument In {"-h", builder.Host, "-p", builder.Port.ToString(), "-U", builder.Username, "-f", fileName, databaseName}
            startInfo.ArgumentList.Add(argument)
        Next
        ' pg_dump reads the password from PGPASSWORD rather than prompting for it; with no
        ' password set, authentication is left to the server's other methods.
        If builder.Password IsNot Nothing Then startInfo.Environment("PGPASSWORD") = builder.Password
        Using dump = Process.Start(startInfo)
            ' Standard error is read to the end before waiting, so a full pipe can't stall pg_dump
            ' while this thread waits for it to exit; the text becomes the exception message on
            ' failure.
            Dim errorText As String = dump.StandardError.ReadToEnd()
            dump.WaitForExit()
            If dump.ExitCode <> 0 Then Throw New IOException($"The backup of {databaseName} failed: {errorText}")
        End Using
        Return fileName
    End Function

    Public Sub RebuildDatabaseIndexes()
        Using context = CreateContext()
            ' Rebuilds every index in the public schema; PostgreSQL blocks writes to each table
            ' while its indexes are rebuilt.
            context.Database.ExecuteSqlRaw("REINDEX SCHEMA public")
        End Using
    End Sub

    Public Function DoesDatabaseHaveRecordSyncQueueTables() As Boolean
        Using context = CreateContext()
            ' The interpolated table name becomes a query parameter. count(*) is cast to int
            ' because it returns bigint, and the column is aliased Value as EF Core expects of a
            ' scalar query. A table of that name in any schema counts.
            Return context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM information_schema.tables WHERE table_name = {"record_sync_queues"}").Single() > 0
        End Using
    End Function

    Public Function GetServerDateAndTime() As DateTime
        Using context = CreateContext()
            ' localtimestamp is the server's clock in its session time zone with no zone attached,
            ' so the value is independent of the workstation's clock.
            Return context.Database.SqlQueryRaw(Of DateTime)("SELECT localtimestamp AS ""Value""").Single()
        End Using
    End Function
#End Region
#Region " Connections "
    Public Function CreateConnectionString(server As String, database As String, useIntegratedSecurity As Boolean, Optional username As String = "", Optional password As String = "") As String
        ' Only host and database are set; port and the other settings keep Npgsql's defaults.
        Dim builder As New NpgsqlConnectionStringBuilder With {.Host = server, .Database = database}
        ' Integrated security leaves the credentials out: Npgsql then signs in as the operating
        ' system user, through GSS/Kerberos where the server asks for it.
        If Not useIntegratedSecurity Then
            builder.Username = username
            builder.Password = password
        End If
        Return builder.ConnectionString
    End Function

    ''' <summary>True only when the named database on that server answers, with this processor's credentials.</summary>
    Public Function TestDatabaseConnection(server As String, database As String) As Boolean
        ' Starts from this processor's connection string, so credentials and port are reused while
        ' the database changes; Timeout is in seconds, so an unreachable server gives up after
        ' about five.
        Dim builder As New NpgsqlConnectionStringBuilder(ConnectionString) With {.Database = database, .Timeout = 5}
        ' A blank server keeps the host already in the connection string.
        If Not String.IsNullOrWhiteSpace(server) Then builder.Host = server
        Try
            Using connection As New NpgsqlConnection(builder.ConnectionString)
                connection.Open()
                Return True
            End Using
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is TimeoutException
            Return False
        End Try
    End Function
#End Region
#Region " Server And Workstation "
    Public Sub UpdateDocuProServerInfo(args As DPServerInfoArgs)
        Using context = CreateContext()
            ' The table is treated as holding one row: the first row found is updated, or one is
            ' created on a fresh database.
            Dim row = context.ServerInfos.FirstOrDefault()
            If row Is Nothing Then
                row = New ServerInfo()
                context.ServerInfos.Add(row)
            End If
            row.ServerName = args.ServerName
            row.InstallPath = args.InstallPath
            row.DocuProVersion = args.DocuProVersion
            ' LastUpdated uses this machine's local time, not the server's clock (see
            ' GetServerDateAndTime).
            row.LastUpdated = Now
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Records the version that this workstation runs.</summary>
    Public Sub UpdateWorkstationDetails(docuProVersion As String)
        Using context = CreateContext()
            Dim machineName As String = Environment.MachineName
            ' The machine name is the workstation's key, so each machine keeps one row that is
            ' updated in place.
            Dim row = context.Workstations.Find(machineName)
            If row Is Nothing Then
                row = New Workstation With {.Name = machineName}
                context.Workstations.Add(row)
            End If
            row.DocuProVersion = docuProVersion
            row.LastUpdated = Now
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetDefaultZoom(zoomType As DefaultZoomTypes, workstation As String) As String
        Using context = CreateContext()
            ' Find takes the key values in key order, the zoom type as its integer and then the
            ' workstation; a missing row or a null zoom gives an empty string.
            Return If(context.DefaultZooms.Find(CInt(zoomType), workstation)?.Zoom, String.Empty)
        End Using
    End Function

    Public Sub SaveDefaultZoom(zoomType As DefaultZoomTypes, machineName As String, defaultZoom As String)
        Using context = CreateContext()
            ' Same key order as GetDefaultZoom; the row is created on the first save and
            ' overwritten after that.
            Dim row = context.DefaultZooms.Find(CInt(zoomType), machineName)
            If row Is Nothing Then
                row = New DefaultZoom With {.ZoomType = zoomType, .Workstation = machineName}
                context.DefaultZooms.Add(row)
            End If
            row.Zoom = defaultZoom
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Names "
    Public Function GetFirstNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        ' Each of these getters re-parses the whole name and takes one slot of _SplitName's array:
        ' 0 first, 1 middle, 2 last, 3 suffix.
        Return _SplitName(fullName, nameFormat)(0)
    End Function

    Public Function GetMiddleNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Return _SplitName(fullName, nameFormat)(1)
    End Function

    Public Function GetLastNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Return _SplitName(fullName, nameFormat)(2)
    End Function

    Public Function GetSuffixFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Return _SplitName(fullName, nameFormat)(3)
    End Function
#End Region
#Region " Page Ranges "
    Public Function InterpretPageRange(printRange As String, maxPages As Integer) As List(Of Integer)
        ' An invalid range yields an empty list, the same as a blank range on a zero-page
        ' document; callers that need the message use ParsePrintRangeStringIntoPagesToPrint.
        Return ParsePrintRangeStringIntoPagesToPrint(printRange, maxPages).PagesToPrint
    End Function

    ''' <summary>
    ''' Reads a range such as "1-3, 5". A blank range is every page. A range that can't be read, or
    ''' that names a page outside 1 to maxPages, is reported in the results with no pages.
    ''' </summary>
    Public Function ParsePrintRangeStringIntoPagesToPrint(printRange As String, maxPages As Integer) As ParsePrintRangeResults
        Dim results As New ParsePrintRangeResults With {.IsValid = True}
        If String.IsNullOrWhiteSpace(printRange) Then
            ' Math.Max stops a zero or negative page count from throwing in Enumerable.Range and
            ' gives an empty, still valid list instead.
            results.PagesToPrint.AddRange(Enumerable.Range(1, Math.Max(maxPages, 0)))
            Return results
        End If
        For Each part As String In printRange.Split(","c)
            ' Each comma-separated part must be one number or two joined by a hyphen, with spaces
            ' allowed around them, such as " 2 - 4"; anything else, including the empty part in
            ' "1,,3", fails.
            Dim match As Match = Regex.Match(part, "^\s*(\d+)\s*(?:-\s*(\d+)\s*)?$")
            Dim first, last As Integer
            ' With no second number, last equals first. TryParse also fails on digit runs too
            ' large for Integer, which are then reported as unreadable.
            If Not match.Success OrElse Not Integer.TryParse(match.Groups(1).Value, first) OrElse
               Not Integer.TryParse(If(match.Groups(2).Success, match.Groups(2).Value, match.Groups(1).Value), last) Then
                Return _InvalidRange($"""{part.Trim()}"" is not a page or a range of pages.")
            End If
            ' A reversed range such as "5-3" fails here as well, and with maxPages below 1 every
            ' page fails.
            If first < 1 OrElse last > maxPages OrElse first > last Then
                Return _InvalidRange($"""{part.Trim()}"" is outside the pages 1 to {maxPages}.")
            End If
            ' Overlaps are merged: "1-3, 2-4" adds 2 and 3 once, and the final sort orders pages
            ' given out of order, so "5, 1-2" becomes 1, 2, 5.
            For page As Integer = first To last
                If Not results.PagesToPrint.Contains(page) Then results.PagesToPrint.Add(page)
            Next
        Next
        results.PagesToPrint.Sort()
        Return results
    End Function

    ''' <summary>Pages 1, 2, 3, 5 read "1-3, 5".</summary>
    Public Function GetPageRangeDisplayString(pages As List(Of Integer)) As String
        Dim parts As New List(Of String)
        ' Duplicates and input order don't matter: 5, 1, 2, 3, 3 becomes 1, 2, 3, 5. An empty list
        ' gives an empty string.
        Dim sorted = pages.Distinct().OrderBy(Function(p) p).ToList()
        Dim index As Integer = 0
        While index < sorted.Count
            Dim last As Integer = index
            ' Extends the run while the next page is exactly one more; for 1, 2, 3, 5 the run from
            ' index 0 stops at index 2.
            While last + 1 < sorted.Count AndAlso sorted(last + 1) = sorted(last) + 1
                last += 1
            End While
            ' A run of one page is written alone and longer runs as first-last; index then jumps
            ' past the run, so 5 starts the next part.
            parts.Add(If(last = index, sorted(index).ToString(), $"{sorted(index)}-{sorted(last)}"))
            index = last + 1
        End While
        Return String.Join(", ", parts)
    End Function
#End Region
#Region " Secrets "
    ''' <summary>AES with a fresh IV in front of the cipher text, as Base64.</summary>
    Public Function EncryptString(stringToEncrypt As String) As String
        ' Aes.Create generates a random 16-byte IV, so encrypting the same text twice gives
        ' different results.
        Using aes As Aes = Aes.Create()
            ' The 32-byte key selects AES-256 and is the same on every call, which lets
            ' DecryptString reverse the result.
            aes.Key = _EncryptionKey()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
            ' EncryptCbc pads with PKCS7 by default, so the cipher text is always at least one
            ' byte longer than the input: 16 bytes of text become 32.
            Dim cipher As Byte() = aes.EncryptCbc(plain, aes.IV)
            ' The IV leads the bytes, which is the layout DecryptString splits on.
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    Public Function DecryptString(encryptedString As String) As String
        ' Text that isn't Base64 throws FormatException here; the first 16 bytes are the IV
        ' written by EncryptString and the rest is cipher text.
        Dim data As Byte() = Convert.FromBase64String(encryptedString)
        Using aes As Aes = Aes.Create()
            aes.Key = _EncryptionKey()
            ' Altered cipher text or a different key usually fails the padding check and throws
            ' CryptographicException rather than returning text.
            Return Encoding.UTF8.GetString(aes.DecryptCbc(data.Skip(16).ToArray(), data.Take(16).ToArray()))
        End Using
    End Function

    ''' <summary>SHA-256 of the text, as lower-case hex.</summary>
    Public Function Hash(textToEncrypt As String) As String
        ' Convert.ToHexString returns upper case, so it is lowered to give 64 lower-case
        ' characters; no salt is added, so equal texts give equal hashes.
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(textToEncrypt))).ToLowerInvariant()
    End Function
#End Region
#Region " Zip Codes And States "
    Public Sub AddZipCode(zipCodeEntity As ZipCodeEntity)
        Using context = CreateContext()
            ' Inserts without looking for an existing zip code; SaveZipCode is the variant that
            ' updates when one exists.
            context.ZipCodes.Add(zipCodeEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub SaveZipCode(zipCodeEntity As ZipCodeEntity)
        Using context = CreateContext()
            ' Update attaches the passed entity and marks every property modified, so all of its
            ' fields overwrite the stored row, not only the changed ones.
            If context.ZipCodes.Any(Function(z) z.ZipCode = zipCodeEntity.ZipCode) Then
                context.ZipCodes.Update(zipCodeEntity)
            Else
                context.ZipCodes.Add(zipCodeEntity)
            End If
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetZipCodeEntity(zipCode As String) As ZipCodeEntity
        Using context = CreateContext()
            ' Not tracked, since the context is disposed on return; Nothing when the zip code is
            ' unknown.
            Return context.ZipCodes.AsNoTracking().FirstOrDefault(Function(z) z.ZipCode = zipCode)
        End Using
    End Function

    Public Function GetStatesForSelection(includeBlankEntry As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' The blank entry uses id 0 and is inserted after sorting, so it always leads the
            ' list.
            Dim items = context.States.OrderBy(Function(s) s.Name).Select(Function(s) New StandardComboBoxItem(s.StateId, s.Name)).ToList()
            If includeBlankEntry Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function

    Public Function GetStatesForSelection_AbbreviationAndName(includeBlankEntry As Boolean) As List(Of StateDropDownItem)
        Using context = CreateContext()
            ' AsEnumerable moves the work into memory after the ordered query, so the "TX - Texas"
            ' style display text is built in .NET rather than translated to SQL.
            Dim items = context.States.OrderBy(Function(s) s.Abbreviation).AsEnumerable().
                Select(Function(s) New StateDropDownItem With {.Value = s.StateId, .Abbreviation = s.Abbreviation, .Name = s.Name, .Display = $"{s.Abbreviation} - {s.Name}"}).ToList()
            If includeBlankEntry Then items.Insert(0, New StateDropDownItem With {.Abbreviation = String.Empty, .Name = String.Empty, .Display = String.Empty})
            Return items
        End Using
    End Function

    ''' <summary>By id when the criteria give one, else by abbreviation.</summary>
    Public Function GetStateEntity(criteria As StateCriteria) As StateEntity
        Using context = CreateContext()
            ' A given id wins even when an abbreviation is also set; Find returns Nothing for an
            ' unknown id.
            If criteria.StateId.HasValue Then Return context.States.Find(criteria.StateId.Value)
            ' Null becomes empty, then the text is trimmed and upper-cased, so " tx" is looked up
            ' as "TX".
            Dim abbreviation As String = If(criteria.StateAbbreviation, String.Empty).Trim().ToUpperInvariant()
            Return context.States.FirstOrDefault(Function(s) s.Abbreviation = abbreviation)
        End Using
    End Function
#End Region
#Region " Export Profiles "
    ''' <summary>Copies a profile's settings under a new name for a workstation; returns the new id.</summary>
    Public Function CopyExportProfile(copyExportProfileArgs As CopyExportProfileArgs) As Integer
        Using context = CreateContext()
            ' Only Settings is carried over from the source; the name and the workstation come
            ' from the arguments.
            Dim source = context.ExportProfiles.Find(copyExportProfileArgs.ProfileId)
            If source Is Nothing Then Throw New ArgumentException($"No export profile has the id {copyExportProfileArgs.ProfileId}.")
            Dim copy As New ExportProfile With {.Name = copyExportProfileArgs.NewProfileName, .WorkstationName = copyExportProfileArgs.WorkstationName, .Settings = source.Settings}
            context.ExportProfiles.Add(copy)
            context.SaveChanges()
            ' SaveChanges fills the generated key into copy, so the new id can be returned.
            Return copy.ExportProfileId
        End Using
    End Function

    Public Sub DeleteExportProfile(profileId As Integer)
        Using context = CreateContext()
            ' ExecuteDelete sends one DELETE straight to the database without loading the row or
            ' calling SaveChanges; an unknown id deletes nothing and raises no error.
            context.ExportProfiles.Where(Function(p) p.ExportProfileId = profileId).ExecuteDelete()
        End Using
    End Sub

    Public Function DoesExportProfileExistForWorkstation(profileName As String, workstationName As String) As Boolean
        Using context = CreateContext()
            ' Name and workstation must both match, so one name may exist on several workstations.
            Return context.ExportProfiles.Any(Function(p) p.Name = profileName AndAlso p.WorkstationName = workstationName)
        End Using
    End Function

    Public Function GetExportProfileComboBoxItems(criteria As ExportProfileCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.ExportProfiles.AsQueryable()
            ' A blank workstation name lists the profiles of all workstations.
            If Not String.IsNullOrWhiteSpace(criteria.WorkstationName) Then query = query.Where(Function(p) p.WorkstationName = criteria.WorkstationName)
            Dim items = query.OrderBy(Function(p) p.Name).Select(Function(p) New StandardComboBoxItem(p.ExportProfileId, p.Name)).ToList()
            ' The extra item has id 0 and goes first; null text becomes an empty string.
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function
#End Region
#Region " Event Log "
    Public Sub AddEventLog(eventLogArgs As EventLogArgs)
        ' Wraps the arguments in one entity; a null workstation means this machine, and the event
        ' time is this machine's local clock.
        AddEventLogEntities(New List(Of EventLogEntity) From {
            New EventLogEntity With {.Title = eventLogArgs.Title, .Details = eventLogArgs.Details, .ItemId = eventLogArgs.ItemId,
                                     .ItemType = eventLogArgs.ItemType, .UserId = eventLogArgs.UserId,
                                     .Workstation = If(eventLogArgs.Workstation, Environment.MachineName), .EventDateTime = Now}})
    End Sub

    Public Sub AddEventLogEntities(events As List(Of EventLogEntity))
        Using context = CreateContext()
            ' All events go through one SaveChanges, so a failure stores none of them.
            context.EventLogs.AddRange(events)
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Menu, Registrar And System User "
    ''' <summary>
    ''' The shortcuts that need no security key, or one that the user holds; a licensed module's shortcut
    ''' only when the module is licensed for the server and database.
    ''' </summary>
    Public Function GetAvailableMenuItemsText(userID As Long, serverName As String, databaseName As String) As List(Of MenuItemShortcut)
        ' One SecurityProcessor serves the permission check of every shortcut below.
        Dim security As New SecurityProcessor(ConnectionString)
        ' Only these two menu types are tied to a licensed module, by module key; every other type
        ' skips the licence check.
        Dim moduleKeys As New Dictionary(Of MenuItemTypes, String) From {{MenuItemTypes.Workflow, "WF"}, {MenuItemTypes.ERecording, "ER"}}
        Using context = CreateContext()
            ' ToList runs the query before filtering because the licence and permission checks are
            ' .NET calls that can't be translated to SQL; each licence check opens its own
            ' context. CInt throws OverflowException for a user id outside the Integer range.
            Return context.MenuItemShortcuts.AsNoTracking().OrderBy(Function(m) m.Description).ToList().
                Where(Function(m) (Not moduleKeys.ContainsKey(m.MenuItemType) OrElse IsLicensedFor(moduleKeys(m.MenuItemType), serverName, databaseName)) AndAlso
                    (String.IsNullOrEmpty(m.SecurityKey) OrElse security.IsUserAuthorized(CInt(userID), m.SecurityKey))).ToList()
        End Using
    End Function

    Public Function GetMenuItemTypeFromDescription(shortcutText As String) As MenuItemTypes
        Using context = CreateContext()
            ' The first shortcut with exactly that description decides; no match gives
            ' MenuItemTypes.None.
            Dim item = context.MenuItemShortcuts.FirstOrDefault(Function(m) m.Description = shortcutText)
            Return If(item Is Nothing, MenuItemTypes.None, item.MenuItemType)
        End Using
    End Function

    ''' <summary>The registrar in office on the date (today when none is given), or an empty string.</summary>
    Public Function GetRegistrarOnDate(targetDate As Date?) As String
        ' Only the date part is used, so a time of day never changes which term matches.
        Dim onDate As Date = If(targetDate, Today).Date
        Using context = CreateContext()
            ' A null end date means still in office, and a term ending on the date still counts;
            ' when terms overlap, the latest start wins, so with one term ending on day D and the
            ' next starting on D, D gives the newer registrar.
            Dim registrar = context.Registrars.Where(Function(r) r.StartDate <= onDate AndAlso (r.EndDate Is Nothing OrElse r.EndDate >= onDate)).
                OrderByDescending(Function(r) r.StartDate).FirstOrDefault()
            Return If(registrar?.Name, String.Empty)
        End Using
    End Function

    ''' <summary>The id of the admin user that the schema inserts, under whom the system's own work is logged.</summary>
    Public Function GetSystemUserId() As Integer
        Using context = CreateContext()
            ' Single throws when no user, or more than one, is named admin.
            Return context.Users.Where(Function(u) u.UserName = "admin").Select(Function(u) u.UserId).Single()
        End Using
    End Function
#End Region
#Region " Licence "
    ''' <summary>True only when the stored key of the module is signed for this server and database.</summary>
    Public Function IsLicensedFor(moduleKey As String, server As String, database As String) As Boolean
        Dim license As License
        Using context = CreateContext()
            ' Licence rows are keyed by module key; the context is released before the RSA check,
            ' which needs no database.
            license = context.Licenses.Find(moduleKey)
        End Using
        ' The signed text is module, server and database joined by bars, and _IsSigned upper-cases
        ' it, so "wf|Srv|Db" and "WF|SRV|DB" verify alike.
        Return license IsNot Nothing AndAlso _IsSigned($"{moduleKey}|{server}|{database}", license.LicenseKey)
    End Function

    ''' <summary>
    ''' Days left until the override date in the license_override_expires option, written "date|signature"
    ''' and signed like a licence key; 0 when unset, unsigned or past.
    ''' </summary>
    Public Function GetOverrideDaysRemaining() As Integer
        ' The value must split into exactly two parts around one bar: the date text and its
        ' signature.
        Dim parts As String() = If(GetGlobalOption("license_override_expires"), String.Empty).Split("|"c)
        Dim expires As Date
        ' The date text is verified exactly as stored, after "OVERRIDE|"; Date.TryParse reads it
        ' in the current culture.
        If parts.Length <> 2 OrElse Not Date.TryParse(parts(0), expires) OrElse Not _IsSigned($"OVERRIDE|{parts(0)}", parts(1)) Then Return 0
        ' Whole days from today: a date ten days ahead gives 10, today gives 0, and a past date is
        ' clamped from negative to 0.
        Return Math.Max(0, CInt((expires.Date - Today).TotalDays))
    End Function

    ''' <summary>True when the signature, in base 64, is the licence key's signature of the text.</summary>
    Private Shared Function _IsSigned(text As String, signature As String) As Boolean
        ' A blank signature fails before any RSA work.
        If String.IsNullOrWhiteSpace(signature) Then Return False
        Try
            Using rsa As RSA = RSA.Create()
                ' The PEM text is imported on every call, so no key object is shared between
                ' calls.
                rsa.ImportFromPem(_licensePublicKey)
                ' PKCS#1 v1.5 with SHA-256 over the upper-cased UTF-8 text; a signature that
                ' doesn't match returns False.
                Return rsa.VerifyData(Encoding.UTF8.GetBytes(text.ToUpperInvariant()), Convert.FromBase64String(signature), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            End Using
        Catch ex As FormatException
            Return False
        End Try
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>
    ''' No fallback: with a user id only that user's row is found, otherwise only the row whose user
    ''' is null.
    ''' </summary>
    Private Shared Function _FindOption(context As DocuProContext, criteria As OptionCriteria) As DocuProOption
        Dim key As String = criteria.OptionKey
        If criteria.UserId.HasValue Then
            Dim userId As Integer = criteria.UserId.Value
            Return context.Options.FirstOrDefault(Function(o) o.OptionKey = key AndAlso o.UserId = userId)
        End If
        Return context.Options.FirstOrDefault(Function(o) o.OptionKey = key AndAlso o.UserId Is Nothing)
    End Function

    Private Shared Function _InvalidRange(message As String) As ParsePrintRangeResults
        ' Built fresh so an invalid result carries none of the pages collected before the bad
        ' part: "1-2, x" yields no pages at all.
        Return New ParsePrintRangeResults With {.IsValid = False, .ErrorMessage = message}
    End Function

    Private Shared Function _EncryptionKey() As Byte()
        ' SHA-256 always yields 32 bytes, exactly the AES-256 key size.
        Return SHA256.HashData(Encoding.UTF8.GetBytes(_encryptionPassphrase))
    End Function

    ''' <summary>First, middle, last and suffix of a name, each empty when absent.</summary>
    Private Shared Function _SplitName(fullName As String, nameFormat As NameFormats) As String()
        ' Commas are padded with spaces so each becomes its own word: "Smith,John" splits into
        ' Smith, a comma and John.
        Dim words As New List(Of String)(If(fullName, String.Empty).Replace(",", " , ").Split(" "c, StringSplitOptions.RemoveEmptyEntries))
        Dim suffix As String = String.Empty
        Dim lastWord = words.Where(Function(w) w <> ",").LastOrDefault()
        ' The last non-comma word is a suffix only when another word remains, so a lone "Jr" stays
        ' a first name; "Smith, John Paul Jr." gives the suffix "Jr." with its dot kept.
        If lastWord IsNot Nothing AndAlso words.Where(Function(w) w <> ",").Count() > 1 AndAlso _nameSuffixes.Contains(lastWord.TrimEnd("."c).ToUpperInvariant()) Then
            suffix = lastWord
            ' LastIndexOf removes that final occurrence, not an earlier identical word.
            words.RemoveAt(words.LastIndexOf(lastWord))
        End If
        Dim last As String = String.Empty
        If nameFormat = NameFormats.LastFirstMiddle AndAlso words.Count > 0 Then
            ' The comma ends the last name; without one, the last name is the first word.
            Dim lastNameWords As Integer = If(words.Contains(","), words.IndexOf(","), 1)
            ' For "Smith, John Paul" the comma is at index 1, so last is "Smith"; a leading comma
            ' gives 0 words and an empty last name.
            last = String.Join(" ", words.Take(lastNameWords))
            words.RemoveRange(0, lastNameWords)
        End If
        ' Remaining commas are dropped before the first and middle names are taken.
        words.RemoveAll(Function(w) w = ",")
        ' In first-middle-last order the final word is the last name only when at least two words
        ' remain, so "John" alone is a first name with no last name.
        If nameFormat = NameFormats.FirstMiddleLast AndAlso words.Count > 1 Then
            last = words(words.Count - 1)
            words.RemoveAt(words.Count - 1)
        End If
        Dim first As String = If(words.Count > 0, words(0), String.Empty)
        ' Every word between the first and the last joins the middle name: "John Paul Smith" gives
        ' first John, middle Paul, last Smith.
        Dim middle As String = String.Join(" ", words.Skip(1))
        Return {first, middle, last, suffix}
    End Function

    Private Shared Function _IsMigration(name As String, target As String) As Boolean
        ' A target matches the full name, or the name's prefix before the underscore, ignoring
        ' case: "0002" and "0002_addusers" both match 0002_AddUsers.
        Return String.Equals(name, target, StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith(target & "_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The embedded scripts by name (such as 0001_Foundation), in order.</summary>
    Private Shared Function _GetMigrationScripts() As SortedDictionary(Of String, String)
        ' Ordinal sorting of the four-digit prefixes puts the scripts in numeric order, which
        ' _ApplyMigrations relies on.
        Dim scripts As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        Dim assembly As Assembly = GetType(UtilitiesProcessor).Assembly
        For Each resourceName As String In assembly.GetManifestResourceNames()
            ' Only resources ending in four digits, an underscore, a name without dots and .sql
            ' count; "x.y.0001_Foundation.sql" gives the key 0001_Foundation.
            Dim match As Match = Regex.Match(resourceName, "(\d{4}_[^.]+)\.sql$")
            If Not match.Success Then Continue For
            Using reader As New StreamReader(assembly.GetManifestResourceStream(resourceName))
                ' Two resources with the same key make Add throw.
                scripts.Add(match.Groups(1).Value, reader.ReadToEnd())
            End Using
        Next
        Return scripts
    End Function

    Private Function _GetAppliedMigrations() As HashSet(Of String)
        Using context = CreateContext()
            ' Created first so reading the applied list works on a database that has never been
            ' migrated.
            _EnsureMigrationsTable(context)
            ' Aliased Value because EF Core maps a scalar query through a column of that name.
            Return context.Database.SqlQueryRaw(Of String)("SELECT name AS ""Value"" FROM schema_migrations").ToHashSet()
        End Using
    End Function

    Private Shared Sub _EnsureMigrationsTable(context As DocuProContext)
        context.Database.ExecuteSqlRaw("CREATE TABLE IF NOT EXISTS schema_migrations (name text PRIMARY KEY, applied_on timestamp NOT NULL DEFAULT localtimestamp)")
    End Sub

    ''' <summary>Runs each pending script in its own transaction, in order, up to the target when one is given.</summary>
    Private Sub _ApplyMigrations(targetMigration As String)
        ' The applied set is read once before any script runs and isn't refreshed during the loop.
        Dim applied = _GetAppliedMigrations()
        Using connection As New NpgsqlConnection(ConnectionString)
            connection.Open()
            For Each script In _GetMigrationScripts()
                If Not applied.Contains(script.Key) Then
                    ' The script and its schema_migrations row commit together, so a failing
                    ' script leaves no record and stays pending, while scripts committed before it
                    ' remain applied and the exception ends the run.
                    Using transaction = connection.BeginTransaction()
                        Using command As New NpgsqlCommand(script.Value, connection, transaction)
                            command.ExecuteNonQuery()
                        End Using
                        Using command As New NpgsqlCommand("INSERT INTO schema_migrations (name) VALUES (@name)", connection, transaction)
                            command.Parameters.AddWithValue("name", script.Key)
                            command.ExecuteNonQuery()
                        End Using
                        transaction.Commit()
                    End Using
                End If
                ' Checked whether or not the script was pending, so the run stops at the target
                ' even when the target is already applied, and later scripts wait.
                If targetMigration IsNot Nothing AndAlso _IsMigration(script.Key, targetMigration) Then Exit For
            Next
        End Using
    End Sub
#End Region
End Class
