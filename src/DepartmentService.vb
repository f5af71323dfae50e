' Forwards department requests to a DepartmentProcessor and, for the edit-form setup, also to an
' InstrumentProcessor. Both processors are created lazily the first time their Value is read. Each
' is built with the constructor's connection string, or with its parameterless constructor when
' that string is blank. Most methods pass their arguments straight through and return the
' processor's result. Only the edit initialization combines both processors, and only the name
' lookup checks its argument first.
Option Explicit On
Option Strict On

Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports Processors
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups


Public Class DepartmentService

    ''' <summary>
    ''' Lazy(Of T) defers building each processor until a method first reads Value. Its default
    ''' thread-safety mode creates at most one instance, even under concurrent first access.
    ''' </summary>
    Private _departmentProcessor As Lazy(Of DepartmentProcessor)
    Private _instrumentProcessor As Lazy(Of InstrumentProcessor)

    ''' <summary>
    ''' This stays empty under the parameterless constructor, which steers both loaders to the
    ''' processors' own parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(ByVal connectionString As String)
        ' A null, empty or whitespace-only string ends up the same as calling the parameterless
        ' constructor; for example, "  " yields New DepartmentProcessor.
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' The lambdas capture Me and read _connectionString only when Value is first accessed, not
        ' at construction time.
        _departmentProcessor = New Lazy(Of DepartmentProcessor)(Function() _LoadDepartmentProcessor())
        _instrumentProcessor = New Lazy(Of InstrumentProcessor)(Function() _LoadInstrumentProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadDepartmentProcessor() As DepartmentProcessor
        ' IsNullOrWhiteSpace, not a plain empty check, decides between the two constructors.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DepartmentProcessor
        End If

        Return New DepartmentProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadInstrumentProcessor() As InstrumentProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New InstrumentProcessor
        End If

        Return New InstrumentProcessor(_connectionString)
    End Function

#Region " Delete "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        Return _departmentProcessor.Value.DeleteDepartmentAlongWithOptions(departmentId)
    End Function

#End Region

#Region "Get"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)> _
    Public Function GetEditDepartmentInitializationInfo(departmentId As Integer) As EditDepartmentInitializationInfo
        Dim initInfo As New EditDepartmentInitializationInfo
        ' The department is loaded first, so this call materializes the department processor
        ' before the instrument processor.
        initInfo.Department = _departmentProcessor.Value.GetDepartment(departmentId)
        ' A default-constructed InstrumentCriteria is passed, so the instrument list is not
        ' narrowed by the department being edited.
        initInfo.Instruments = _instrumentProcessor.Value.GetInstrumentsForSelection(New InstrumentCriteria())
        Return initInfo
    End Function


#End Region

#Region " Maintenance "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)> _
    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Return _departmentProcessor.Value.GetDepartmentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetDepartmentName(departmentId As Integer) As String
        ' This guard runs before _departmentProcessor.Value is read. Its second argument is the
        ' id's own text, such as "5", rather than a parameter name.
        Argument.IsNumericAndGreaterThanZero(departmentId, CStr(departmentId))
        Return _departmentProcessor.Value.GetDepartmentName(departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Return _departmentProcessor.Value.GetDepartmentsThatResetIncrementalAnnually()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Return _departmentProcessor.Value.GetFeeStructureForDepartmentAndInstrument(departmentId, instrumentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        ' No arguments are passed, so which departments qualify is decided entirely inside the
        ' processor.
        _departmentProcessor.Value.ResetNextAvailableDocumentNumberForApplicableDepartments()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As Object
        ' The result is typed as Object, so callers must know the processor's actual return shape
        ' to use it.
        Return _departmentProcessor.Value.GetDepartmentsForEditInstrumentFormGrid(instrumentID)
    End Function

#End Region

#Region " Selection "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Return _departmentProcessor.Value.GetDepartmentsForSelection(criteria)
    End Function

#End Region

#Region " Department "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function GetDepartment(departmentId As Integer) As Department
        Return _departmentProcessor.Value.GetDepartment(departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Return _departmentProcessor.Value.SaveDepartment(department, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TrivialWrapper)>
    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        ' The department id goes to the processor unchecked, unlike in GetDepartmentName.
        _departmentProcessor.Value.IncrementDepartmentNextAvailableDocumentNumber(departmentId)
    End Sub

#End Region

End Class
