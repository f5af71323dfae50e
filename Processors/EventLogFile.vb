Imports System.IO

''' <summary>
''' Stand-in for the Windows event log, which these machines do not have: each entry is a line of
''' a text file, the one that DOCUPRO_EVENT_LOG names, else docupro-event.log in the temp folder.
''' </summary>
Public NotInheritable Class EventLogFile
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property FilePath As String
        Get
            Return If(Environment.GetEnvironmentVariable("DOCUPRO_EVENT_LOG"), Path.Combine(Path.GetTempPath(), "docupro-event.log"))
        End Get
    End Property

    ''' <summary>Writes nothing when logging is off.</summary>
    Public Shared Sub Write(source As String, message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        If Not isLoggingEnabled Then Return
        SyncLock GetType(EventLogFile)
            File.AppendAllText(FilePath, $"{Now:yyyy-MM-dd HH:mm:ss} {entryType} {source}: {message}{Environment.NewLine}")
        End SyncLock
    End Sub
End Class
