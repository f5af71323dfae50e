Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

''' <summary>
''' Forwards form field option reads and writes to FieldOptionProcessor without validation.
''' </summary>
Public Class FieldOptionService

    ''' <summary>
    ''' Not created until GetFieldOptions or SaveFieldOptions reads Value, so constructing the
    ''' service alone does no processor setup.
    ''' </summary>
    Private _fieldOptionProcessor As Lazy(Of FieldOptionProcessor)
    ''' <summary>
    ''' ReadOnly and set only in the one-argument constructor; the parameterless path keeps
    ''' String.Empty.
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

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        ' If the FieldOptionProcessor constructor throws, Lazy caches the exception, so the same
        ' service instance keeps failing and a new instance is needed to retry.
        _fieldOptionProcessor = New Lazy(Of FieldOptionProcessor)(Function() _LoadFieldOptionProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadFieldOptionProcessor() As FieldOptionProcessor
        ' A blank connection string selects the parameterless processor constructor, the same rule
        ' every service here follows.
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New FieldOptionProcessor()
        ' Reached only when the string holds at least one non-whitespace character; it is handed
        ' over as is, without trimming.
        Return New FieldOptionProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetFieldOptions(formID As Integer) As List(Of DocuProCommon.POCO.FieldOption)
        ' formID goes through unchecked; a zero or unknown id is left to the processor.
        Return _fieldOptionProcessor.Value.GetFieldOptions(formID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub SaveFieldOptions(options As List(Of DocuProCommon.POCO.FieldOption))
        ' The list is passed as the same reference, so any changes the processor makes to its
        ' items are visible to the caller afterward.
        _fieldOptionProcessor.Value.SaveFieldOptions(options)
    End Sub

#End Region


  
End Class
