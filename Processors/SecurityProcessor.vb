''' <summary>
''' Who may sign in, and who holds a security key through the roles given to them.
''' </summary>
Public Class SecurityProcessor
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
    ''' <summary>True when an active user of that name has a stored hash that the password matches.</summary>
    Public Function IsValidUser(username As String, password As String) As Boolean
        Dim passwordHash As String = New UtilitiesProcessor(ConnectionString).Hash(password)
        Using context = CreateContext()
            Return context.Users.Any(Function(u) u.UserName = username AndAlso u.Active AndAlso u.PasswordHash = passwordHash)
        End Using
    End Function

    Public Function IsUserAuthorized(username As String, securityKey As String) As Boolean
        Using context = CreateContext()
            Dim userId = context.Users.Where(Function(u) u.UserName = username).Select(Function(u) CType(u.UserId, Integer?)).FirstOrDefault()
            Return userId.HasValue AndAlso IsUserAuthorized(userId.Value, securityKey)
        End Using
    End Function

    ''' <summary>True when one of the user's roles holds the key.</summary>
    Public Function IsUserAuthorized(userId As Integer, securityKey As String) As Boolean
        Using context = CreateContext()
            Return (From userRole In context.UserRoles
                    Join roleKey In context.RoleSecurityKeys On userRole.RoleId Equals roleKey.RoleId
                    Join key In context.SecurityKeys On roleKey.SecurityKeyId Equals key.SecurityKeyId
                    Where userRole.UserId = userId AndAlso key.KeyName = securityKey).Any()
        End Using
    End Function
#End Region
End Class
