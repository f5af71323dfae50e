Imports DocuProCommon.Entities

''' <summary>
''' Keeps the error log, and notes which entries have been sent by email.
''' </summary>
Public Class ErrorLogProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Public Methods "
    ''' <summary>Stores the entry; its new id is set on the entity the caller holds.</summary>
    Public Sub AddErrorLog(ByRef newErrorLog As ErrorLogEntity)
        If newErrorLog.ErrorDate = Date.MinValue Then newErrorLog.ErrorDate = Now
        Using context = CreateContext()
            context.ErrorLogs.Add(newErrorLog)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub LogEmail(errorLogId As Integer)
        Using context = CreateContext()
            Dim entry = context.ErrorLogs.Find(errorLogId)
            If entry Is Nothing Then Throw New ArgumentException($"No error log has the id {errorLogId}.", NameOf(errorLogId))
            entry.Emailed = True
            context.SaveChanges()
        End Using
    End Sub
#End Region
End Class
