' Exposes two credential checks, each of which validates its two string arguments with the
' Argument helpers and then forwards them to a SecurityProcessor held in a Lazy. The processor is
' built on the first call, not in the constructor. It gets the connection string when one was
' supplied and uses its parameterless constructor otherwise.
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Public Class SecurityService

    ''' <summary>
    ''' Set by _InitializeProcessors from both constructors. The default Lazy mode builds one shared
    ''' processor even under concurrent first calls, and it caches any exception the factory throws,
    ''' so later calls rethrow that exception.
    ''' </summary>
    Private _securityProcessor As Lazy(Of Processors.SecurityProcessor)
    Private ReadOnly _connectionString As String

#Region "Constructors"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

#End Region

#Region "Public Methods"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function IsUserAuthorized(ByVal username As String, ByVal securityKey As String) As Boolean

        ' Both checks run before Value, so if either throws, the processor is never constructed.
        Argument.IsNotNullOrWhiteSpace(username, "username")
        Argument.IsNotNullOrWhiteSpace(securityKey, "securityKey")

        Return _securityProcessor.Value.IsUserAuthorized(username, securityKey)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function IsValidUser(ByVal username As String, ByVal password As String) As Boolean

        Argument.IsNotNullOrWhiteSpace(username, "username")
        Argument.IsNotNullOrWhiteSpace(password, "password")

        Return _securityProcessor.Value.IsValidUser(username, password)
    End Function

#End Region

#Region "Private Methods"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Sub _InitializeProcessors()
        _securityProcessor = New Lazy(Of Processors.SecurityProcessor)(
            Function()
                Return _LoadSecurityProcessor()
            End Function)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Function _LoadSecurityProcessor() As Processors.SecurityProcessor
        ' The parameterless constructor leaves _connectionString as Nothing, which
        ' IsNullOrWhiteSpace treats the same as empty or all-whitespace text, so all three cases
        ' select the default processor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.SecurityProcessor
        End If

        Return New Processors.SecurityProcessor(_connectionString)
    End Function

#End Region

End Class
