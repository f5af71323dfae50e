Imports System.IO

' Stand-in for the Windows event log, which these machines do not have: each entry is a line of
' a text file, the one that DOCUPRO_EVENT_LOG names, else docupro-event.log in the temp folder.
Public Module EventLogFile
    Public ReadOnly FilePath As String = If(Environment.GetEnvironmentVariable("DOCUPRO_EVENT_LOG"), Path.Combine(Path.GetTempPath(), "docupro-event.log"))
    Private ReadOnly _lock As New Object

    Public Sub Write(source As String, message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        If Not isLoggingEnabled Then Return
        SyncLock _lock
            File.AppendAllText(FilePath, $"{Now:yyyy-MM-dd HH:mm:ss} {entryType} {source}: {message}{Environment.NewLine}")
        End SyncLock
    End Sub
End Module
