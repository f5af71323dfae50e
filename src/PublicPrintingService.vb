Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Processors

''' <summary>
''' Business object layer service for public printing operations.
''' </summary>
Public Class PublicPrintingService
    ''' <summary>
    ''' The lazy loaded department processor.
    ''' </summary>
    Private _departmentProcessor As Lazy(Of DepartmentProcessor)

    ''' <summary>
    ''' The lazy loaded utilities processor.
    ''' </summary>
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)

    ''' <summary>
    ''' The lazy loaded public printing processor.
    ''' </summary>
    Private _publicPrintingProcessor As Lazy(Of PublicPrintingProcessor)

    ''' <summary>
    ''' The database connection string.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PublicPrintingService"/> class.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        ' Leaves _connectionString empty, so each processor is later built with its own
        ' parameterless constructor.
        _InitializeProcessors()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PublicPrintingService"/> class.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        ' The lazy factories read this field only on first use, but it is ReadOnly and can
        ' only be set here in the constructor.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

#End Region ' Constructors

#Region "Helper Functions"

    ''' <summary>
    ''' Initializes the processors.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' Each Lazy uses the default thread-safe mode, so each processor is created at most
        ' once per service, on first use. If a factory throws, that exception is cached and
        ' rethrown on every later access.
        _departmentProcessor = New Lazy(Of DepartmentProcessor)(Function()
                                                                    Return _LoadDepartmentProcessor()
                                                                End Function)
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function()
                                                                  Return _LoadUtilitiesProcessor()
                                                              End Function)
        _publicPrintingProcessor = New Lazy(Of PublicPrintingProcessor)(Function()
                                                                            Return _LoadPublicPrintingProcessor()
                                                                        End Function)
    End Sub

    ''' <summary>
    ''' Loads the department processor.
    ''' </summary>
    ''' <returns>An instance of <see cref="DepartmentProcessor"/>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadDepartmentProcessor() As DepartmentProcessor
        ' A null, empty or whitespace-only connection string falls back to the parameterless
        ' processor constructor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DepartmentProcessor()
        End If
        Return New DepartmentProcessor(_connectionString)
    End Function

    ''' <summary>
    ''' Loads the public printing processor.
    ''' </summary>
    ''' <returns>An instance of <see cref="PublicPrintingProcessor"/>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadPublicPrintingProcessor() As PublicPrintingProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New PublicPrintingProcessor()
        End If
        Return New PublicPrintingProcessor(_connectionString)
    End Function

    ''' <summary>
    ''' Loads the utilities processor.
    ''' </summary>
    ''' <returns>An instance of <see cref="UtilitiesProcessor"/>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesProcessor()
        End If
        Return New UtilitiesProcessor(_connectionString)
    End Function

#End Region ' Helper Functions

    ''' <summary>
    ''' Checks if the public printing department and instrument are set in the options.
    ''' </summary>
    ''' <returns>True if set, false if not.</returns>
    Public Function ArePublicPrintingOptionsSet() As Boolean
        Dim publicPrintingDepartment = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "public_printing_department"})
        Dim publicPrintingInstrument = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "public_printing_instrument"})

        ' AndAlso short-circuits, so CDbl runs only after both values pass IsNumeric. A
        ' missing or non-numeric value returns False instead of throwing. Values such as "0"
        ' or "-3" also count as not set, while "2.5" counts as set.
        Return IsNumeric(publicPrintingInstrument) AndAlso IsNumeric(publicPrintingDepartment) AndAlso
               (CDbl(publicPrintingInstrument) > 0 AndAlso CDbl(publicPrintingDepartment) > 0)
    End Function

    ''' <summary>
    ''' Does the user have access to the Public Printing department?
    ''' </summary>
    ''' <param name="userID">The user ID. </param>
    ''' <returns>An instance of <see cref="CanAccessPublicPrintingDepartmentResponse"></see>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Function DoesUserHaveAccessToPublicPrintingDepartment(userID As Long) As CanAccessPublicPrintingDepartmentResponse
        Return _publicPrintingProcessor.Value.DoesUserHaveAccessToPublicPrintingDepartment(userID)
    End Function

    ''' <summary>
    ''' Gets the information required for the public printing options form.
    ''' </summary>
    ''' <returns>An instance of <see cref="PublicPrintingOptionsInitializationInfo"/>.</returns>
    Public Function GetPublicPrintingOptionsInitializationInfo(userId As Integer) As PublicPrintingOptionsInitializationInfo
        ' Runs before any processor is created or queried, so a rejected userId never reaches
        ' the data layer.
        Argument.IsNumericAndGreaterThanZero(userId, "userID")

        Dim optionsInitializationInfo = New PublicPrintingOptionsInitializationInfo
        Dim departmentCriteria = New DepartmentCriteria With {
            .UserId = userId,
            .IncludeAdditionalItemFirst = True
        }
        ' The department list is filled whether or not the options below are set.
        optionsInitializationInfo.Departments = _departmentProcessor.Value.GetDepartmentsForSelection(departmentCriteria)

        Dim publicPrintingDepartment = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "public_printing_department"})
        Dim publicPrintingInstrument = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "public_printing_instrument"})

        ' Unlike ArePublicPrintingOptionsSet, zero and negative values are passed through
        ' here. A non-numeric value leaves the property at its default. CInt rounds halves to
        ' even ("2.5" gives 2, "3.5" gives 4), and a value outside the Integer range throws
        ' OverflowException.
        If IsNumeric(publicPrintingDepartment) Then optionsInitializationInfo.PublicPrintingDepartment = CInt(publicPrintingDepartment)
        If IsNumeric(publicPrintingInstrument) Then optionsInitializationInfo.PublicPrintingInstrument = CInt(publicPrintingInstrument)

        Return optionsInitializationInfo
    End Function

    ''' <summary>
    ''' Sets the configuration options key/value for the public printing department.
    ''' </summary>
    ''' <param name="departmentId">The option keys' value.</param>
    ''' <param name="instrumentId">The option keys' value.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Sub SavePublicPrintingOptions(departmentId As Integer, instrumentId As Integer)
        ' The keys must match those read above. No range check is made, so storing 0 or less
        ' makes ArePublicPrintingOptionsSet return False.
        _utilitiesProcessor.Value.SetOption(New OptionCriteria With {.OptionKey = "public_printing_department", .OptionValue = CStr(departmentId)})
        ' This is written in a separate call after the department, so if it throws, the
        ' department value stays saved.
        _utilitiesProcessor.Value.SetOption(New OptionCriteria With {.OptionKey = "public_printing_instrument", .OptionValue = CStr(instrumentId)})
    End Sub
End Class
