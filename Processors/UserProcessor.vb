Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' Users: lookups, roles, departments, email addresses and the email signature.
''' </summary>
Partial Public Class UserProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    Private Const _emailSignatureOptionKey As String = "email_signature"
#End Region
#Region " Lookups "
    Public Function GetUser(userName As String) As UserEntity
        Using context = CreateContext()
            Return context.Users.AsNoTracking().FirstOrDefault(Function(u) u.UserName = userName)
        End Using
    End Function

    Public Function IsPublicPrintingUser(userID As Long) As Boolean
        Using context = CreateContext()
            Return context.Users.Any(Function(u) u.UserId = userID AndAlso u.IsPublicPrintingUser)
        End Using
    End Function

    ''' <summary>Users by name, shown by full name where they have one.</summary>
    Public Function GetUsersForSelection(userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.Users.AsQueryable()
            If userCriteria.OnlyTrackingPrintsUsers Then query = query.Where(Function(u) u.TrackPrints)
            Dim items = query.OrderBy(Function(u) u.FullName).ThenBy(Function(u) u.UserName).
                AsEnumerable().
                Select(Function(u) New StandardComboBoxItem(u.UserId, If(String.IsNullOrWhiteSpace(u.FullName), u.UserName, u.FullName))).
                ToList()
            If userCriteria.IncludeAllUserEntry Then items.Insert(0, New StandardComboBoxItem(0, userCriteria.AllUserEntryText))
            Return items
        End Using
    End Function

    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        Using context = CreateContext()
            Dim roles = (From userRole In context.UserRoles
                         Join role In context.Roles On userRole.RoleId Equals role.RoleId
                         Order By role.Name
                         Select userRole.UserId, role.RoleId, role.Name).ToList().ToLookup(Function(r) r.UserId)
            Return context.Users.OrderBy(Function(u) u.UserName).AsEnumerable().
                Select(Function(u) New UserWithRoles With {
                    .UserId = u.UserId,
                    .UserName = u.UserName,
                    .FullName = u.FullName,
                    .Roles = roles(u.UserId).Select(Function(r) New StandardComboBoxItem(r.RoleId, r.Name)).ToList()}).
                ToList()
        End Using
    End Function

    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Using context = CreateContext()
            Return context.UserDepartments.Where(Function(ud) ud.UserId = userId).
                Select(Function(ud) ud.DepartmentId).Distinct().OrderBy(Function(id) id).ToList()
        End Using
    End Function
#End Region
#Region " Roles "
    ''' <summary>Gives the user the role, or takes it away; giving it twice or taking it from one without it changes nothing.</summary>
    Public Sub SaveUserRole(userId As Integer, roleId As Long, hasRole As Boolean)
        Dim role As Integer = CInt(roleId)
        Using context = CreateContext()
            Dim row = context.UserRoles.Find(userId, role)
            If hasRole AndAlso row Is Nothing Then
                context.UserRoles.Add(New UserRole With {.UserId = userId, .RoleId = role})
            ElseIf Not hasRole AndAlso row IsNot Nothing Then
                context.UserRoles.Remove(row)
            End If
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Email Addresses "
    Public Function GetUserEmailAddressListing(userID As Integer) As List(Of EmailAddress)
        Using context = CreateContext()
            Return context.UserEmailAddresses.AsNoTracking().Where(Function(e) e.UserId = userID).OrderBy(Function(e) e.Address).ToList()
        End Using
    End Function

    ''' <summary>The list becomes the user's addresses: those missing are added, those not in it removed (case aside).</summary>
    Public Sub UpdateUserEmailAddressList(usedAddresses As List(Of String), userId As Integer)
        Dim wanted = usedAddresses.Select(Function(a) a.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Using context = CreateContext()
            Dim existing = context.UserEmailAddresses.Where(Function(e) e.UserId = userId).ToList()
            context.UserEmailAddresses.RemoveRange(existing.Where(Function(e) Not wanted.Contains(e.Address, StringComparer.OrdinalIgnoreCase)))
            For Each address In wanted.Where(Function(a) Not existing.Any(Function(e) String.Equals(e.Address, a, StringComparison.OrdinalIgnoreCase)))
                context.UserEmailAddresses.Add(New EmailAddress With {.UserId = userId, .Address = address})
            Next
            context.SaveChanges()
        End Using
    End Sub

    Public Sub RemoveUserEmailAddress(userId As Integer, emailAddressToRemove As String)
        Dim address As String = If(emailAddressToRemove, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            context.UserEmailAddresses.Where(Function(e) e.UserId = userId AndAlso e.Address.ToLower() = address).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Email Signature "
    ''' <summary>The signature is the user's own value of the email_signature option.</summary>
    Public Function GetEmailSignature(userId As Integer) As String
        Using context = CreateContext()
            Return If(context.Options.Where(Function(o) o.OptionKey = _emailSignatureOptionKey AndAlso o.UserId = userId).
                Select(Function(o) o.OptionValue).FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Sub SaveEmailSignature(userId As Integer, signature As String)
        Call New UtilitiesProcessor(ConnectionString).SetOption(New OptionCriteria With {.OptionKey = _emailSignatureOptionKey, .OptionValue = signature, .UserId = userId})
    End Sub
#End Region
End Class
