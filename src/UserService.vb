' Forwards user lookups, e-mail address and signature maintenance, and role assignment to a
' UserProcessor that lives in a Lazy field and is created on the first call. The processor gets
' the stored connection string when that string has text and uses its parameterless constructor
' otherwise. A few methods check their arguments before touching the processor, while the rest
' pass values through and return the processor's result unchanged.
Imports System.Collections.Generic
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups


Public Class UserService

    Private _userProcessor As Lazy(Of Processors.UserProcessor)

    ''' <summary>
    ''' Because this starts as String.Empty, the parameterless constructor, like a blank
    ''' connectionString, selects the default processor in _LoadUserProcessor.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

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
    Public Function IsPublicPrintingUser(ByVal userID As Long) As Boolean
        Return _userProcessor.Value.IsPublicPrintingUser(userID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetUser(ByVal userName As String) As UserEntity
        Return _userProcessor.Value.GetUser(userName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetUserDepartments(ByVal userId As Integer) As List(Of Integer)
        Return _userProcessor.Value.GetUserDepartments(userId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetUserEmailAddressListing(ByVal userID As Integer) As List(Of EmailAddress)
        Return _userProcessor.Value.GetUserEmailAddressListing(userID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetUsersForSelection(ByVal userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        ' The check comes before Value, so if it throws, the user processor is not created.
        Argument.IsNotNull(userCriteria, "User Criteira")
        Return _userProcessor.Value.GetUsersForSelection(userCriteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        Return _userProcessor.Value.GetUsersWithRoles()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub RemoveUserEmailAddress(ByVal userId As Integer, ByVal emailAddressToRemove As String)
        _userProcessor.Value.RemoveUserEmailAddress(userId, emailAddressToRemove)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub SaveUserRole(ByVal userId As Integer, ByVal roleId As Long, ByVal hasRole As Boolean)
        Argument.IsNumericAndGreaterThanZero(userId, "userId")
        ' roleId is a Long but is converted with CInt for this check, so a value outside the
        ' Integer range throws OverflowException before the check itself runs. The original Long,
        ' not the converted value, is what reaches SaveUserRole.
        Argument.IsNumericAndGreaterThanZero(CInt(roleId), "roleId")
        _userProcessor.Value.SaveUserRole(userId, roleId, hasRole)
    End Sub

    Public Sub UpdateUserEmailAddressList(ByVal usedAddresses As List(Of String), ByVal userId As Integer)
        Argument.IsNumericAndGreaterThanZero(userId, "userId")
        ' usedAddresses must not be Nothing, because For Each reads it directly. Every entry is
        ' checked before the processor is called, so if any entry fails, the processor is never
        ' reached for this update. An empty list passes the loop and is forwarded unchanged.
        For Each emailAddress As String In usedAddresses
            Argument.IsNotNullOrWhiteSpace(emailAddress, "emailAddress")
        Next
        _userProcessor.Value.UpdateUserEmailAddressList(usedAddresses, userId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Function GetEmailSignature(ByVal userId As Integer) As String
        Return _userProcessor.Value.GetEmailSignature(userId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessor)>
    Public Sub SaveEmailSignature(ByVal userId As Integer, ByVal signature As String)
        _userProcessor.Value.SaveEmailSignature(userId, signature)
    End Sub

#End Region

#Region "Private Methods"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Sub _InitializeProcessors()
        ' The factory runs once, on the first Value access. In the default thread-safe mode, an
        ' exception from the processor constructor is cached and rethrown on every later call.
        _userProcessor = New Lazy(Of Processors.UserProcessor)(
            Function()
                Return _LoadUserProcessor()
            End Function)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WrapsProcessorInitialization)>
    Private Function _LoadUserProcessor() As Processors.UserProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.UserProcessor
        End If

        Return New Processors.UserProcessor(_connectionString)
    End Function

#End Region

End Class
