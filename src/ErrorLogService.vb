Imports System.ServiceModel
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

''' <summary>
''' Forwards error-log calls to ErrorLogProcessor with no checks of its own.
''' </summary>
Public Class ErrorLogService

    ''' <summary>
    ''' Created on first use, so the connection string chosen in the constructor is only applied
    ''' when a log call is made.
    ''' </summary>
    Private _errorLogProcessor As Lazy(Of ErrorLogProcessor)
    ''' <summary>
    ''' Stays String.Empty under the parameterless constructor. Being ReadOnly, it can only be set
    ''' during construction, so the deferred factory reads the value fixed then.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructor"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub
#End Region

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        ' A Lazy built from a factory defaults to the thread-safe ExecutionAndPublication mode, so
        ' concurrent first calls share one processor; if construction throws, Lazy caches that
        ' exception and rethrows it on every later call.
        _errorLogProcessor = New Lazy(Of ErrorLogProcessor)(Function() _LoadErrorLogProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadErrorLogProcessor() As ErrorLogProcessor
        ' Nothing, an empty string or "   " all pass IsNullOrWhiteSpace and select the
        ' parameterless processor constructor.
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New ErrorLogProcessor()
        Return New ErrorLogProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub AddErrorLog(ByRef newErrorLog As DocuProCommon.Entities.ErrorLogEntity)
        ' The parameter is ByRef, so a reassignment made during this call reaches the caller's
        ' variable.
        _errorLogProcessor.Value.AddErrorLog(newErrorLog)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub LogEmail(errorLogId As Int32)
        _errorLogProcessor.Value.LogEmail(errorLogId)
    End Sub

#End Region

End Class
