Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

''' <summary>
''' Forwards export requests to ExportProcessor. The connection string decides which processor
''' constructor is used on first call.
''' </summary>
Public Class ExportService

    ''' <summary>
    ''' Assigned in both constructors through _InitializeProcessors, so it is never Nothing once an
    ''' instance exists, though the processor inside is not built until first use.
    ''' </summary>
    Private _exportProcessor As Lazy(Of ExportProcessor)
    ''' <summary>
    ''' Left empty by the parameterless constructor; a blank or whitespace-only value passed in
    ''' behaves the same way.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructors"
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

#Region "Properties"

#End Region

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        ' The lambda reads _connectionString when Value is first read, not when this line runs,
        ' and Lazy's default thread-safe mode runs it at most once per service instance.
        _exportProcessor = New Lazy(Of ExportProcessor)(Function() _LoadExportProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadExportProcessor() As ExportProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New ExportProcessor()
        Return New ExportProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetDataForGrantorGranteeCSVExport(documentIds As List(Of Int32)) As List(Of DocuProCommon.POCO.GrantorGranteeExport)
        ' documentIds is passed through unchecked, so handling of an empty or Nothing list rests
        ' with ExportProcessor.
        Return _exportProcessor.Value.GetDataForGrantorGranteeCSVExport(documentIds)
    End Function

#End Region

End Class
