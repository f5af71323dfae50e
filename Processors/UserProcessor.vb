Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>Users: lookups, roles, departments, email addresses and the email signature.</summary>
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
#Region " Lookups "
    Public Function GetUser(userName As String) As UserEntity
        Using context = CreateContext()
            ' The user is read without tracking, by exact user name; Nothing when no user has that
            ' name.
            Return context.Users.AsNoTracking().FirstOrDefault(Function(u) u.UserName = userName)
        End Using
    End Function

    Public Function IsPublicPrintingUser(userID As Long) As Boolean
        Using context = CreateContext()
            Return context.Users.Any(Function(u) u.UserId = userID AndAlso u.IsPublicPrintingUser)
        End Using
    End Function

    ' Shown by full name where there is one.
    Public Function GetUsersForSelection(userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' When OnlyTrackingPrintsUsers is False, the filter passes every user. Sorting on the
            ' display text means users with a full name sort by it, not by login.
            Dim items = context.Users.Where(Function(u) u.TrackPrints OrElse Not userCriteria.OnlyTrackingPrintsUsers).
                Select(Function(u) New StandardComboBoxItem With {.Value = u.UserId, .Display = If(u.FullName, u.UserName)}).
                OrderBy(Function(i) i.Display).ToList()
            ' "All Users" is inserted after sorting with value 0, so it always stays first.
            If userCriteria.IncludeAllUserEntry Then items.Insert(0, New StandardComboBoxItem(0, "All Users"))
            Return items
        End Using
    End Function

    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        Using context = CreateContext()
            ' Each user carries a nested list of its roles, with the role id as value and the role
            ' name as display. Users are ordered by user name.
            Return context.Users.OrderBy(Function(u) u.UserName).
                Select(Function(u) New UserWithRoles With {.UserId = u.UserId, .UserName = u.UserName, .FullName = u.FullName,
                    .Roles = (From ur In context.UserRoles Join r In context.Roles On ur.RoleId Equals r.RoleId
                              Where ur.UserId = u.UserId Select New StandardComboBoxItem With {.Value = r.RoleId, .Display = r.Name}).ToList()}).
                ToList()
        End Using
    End Function

    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Using context = CreateContext()
            ' Duplicate department links collapse to one id, and the ids come back sorted.
            Return context.UserDepartments.Where(Function(ud) ud.UserId = userId).Select(Function(ud) ud.DepartmentId).Distinct().OrderBy(Function(id) id).ToList()
        End Using
    End Function
#End Region
#Region " Roles And Email "
    Public Sub SaveUserRole(userId As Integer, roleId As Long, hasRole As Boolean)
        Using context = CreateContext()
            ' Find uses the composite key in the order (user, role). CInt throws OverflowException
            ' for a roleId outside the Integer range.
            Dim row = context.UserRoles.Find(userId, CInt(roleId))
            ' Granting a role the user already holds, or revoking one they lack, changes nothing.
            ' SaveChanges then has no work to do.
            If hasRole AndAlso row Is Nothing Then context.UserRoles.Add(New UserRole With {.UserId = userId, .RoleId = CInt(roleId)})
            If Not hasRole AndAlso row IsNot Nothing Then context.UserRoles.Remove(row)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetUserEmailAddressListing(userID As Integer) As List(Of EmailAddress)
        Using context = CreateContext()
            ' The user's addresses are returned sorted by address text.
            Return context.UserEmailAddresses.Where(Function(e) e.UserId = userID).OrderBy(Function(e) e.Address).ToList()
        End Using
    End Function

    ' The list becomes the user's addresses.
    Public Sub UpdateUserEmailAddressList(usedAddresses As List(Of String), userId As Integer)
        Using context = CreateContext()
            ' The removals and additions are saved by one SaveChanges call, so they take effect
            ' together. An empty list leaves the user with no addresses.
            context.UserEmailAddresses.RemoveRange(context.UserEmailAddresses.Where(Function(e) e.UserId = userId))
            ' Addresses are trimmed and de-duplicated ignoring case, keeping the first spelling.
            ' For example, " A@x " and "a@x" store only "A@x".
            context.UserEmailAddresses.AddRange(usedAddresses.Select(Function(a) a.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(a) New EmailAddress With {.UserId = userId, .Address = a}))
            context.SaveChanges()
        End Using
    End Sub

    Public Sub RemoveUserEmailAddress(userId As Integer, emailAddressToRemove As String)
        ' The address is trimmed and lower-cased, and the column is lower-cased too, so the match
        ' ignores case. A Nothing address becomes empty.
        Dim address As String = If(emailAddressToRemove, "").Trim().ToLower()
        Using context = CreateContext()
            ' ExecuteDelete removes every matching row in one statement, without loading them.
            context.UserEmailAddresses.Where(Function(e) e.UserId = userId AndAlso e.Address.ToLower() = address).ExecuteDelete()
        End Using
    End Sub

    ' The signature is the user's email_signature option (else the office-wide one).
    Public Function GetEmailSignature(userId As Integer) As String
        Return New UtilitiesProcessor(ConnectionString).GetOption(New OptionCriteria With {.OptionKey = "email_signature", .UserId = userId})
    End Function

    Public Sub SaveEmailSignature(userId As Integer, signature As String)
        ' Stores the signature under the same option key and user id that GetEmailSignature reads.
        Call New UtilitiesProcessor(ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "email_signature", .OptionValue = signature, .UserId = userId})
    End Sub
#End Region
End Class
