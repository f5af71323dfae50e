Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

''' <summary>Checkouts: an item held by one user, at one workstation, in one application.</summary>
Partial Public Class CheckoutProcessor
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
    ' Checking out again what the caller holds renews it; what someone else holds is refused.
    Public Sub CheckOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        Using context = CreateContext()
            ' The item is found by id and type together, so the same id under two item types means
            ' two separate checkouts.
            Dim row = context.Checkouts.FirstOrDefault(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType)
            If row Is Nothing Then
                row = New CheckOutItem With {.ItemId = itemId, .ItemType = itemType, .UserId = userId, .Workstation = workstation, .ApplicationId = applicationId}
                context.Checkouts.Add(row)
            ElseIf Not _IsHeldBy(row, userId, workstation, applicationId) Then
                ' Someone else's hold is refused before anything changes. The exception names the
                ' holding user id and workstation, and nothing is saved.
                Throw New InvalidOperationException($"Item {itemId} is checked out by user {row.UserId} on {row.Workstation}.")
            End If
            ' The date is set on new rows and on renewals alike, so renewing moves the caller's
            ' checkout date to the current local time.
            row.CheckOutDate = Now
            context.SaveChanges()
        End Using
    End Sub

    ' Checked out means held by anyone but this user, at this workstation, in this application.
    Public Function IsCheckedOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As CheckoutResponse
        Using context = CreateContext()
            Dim row = context.Checkouts.FirstOrDefault(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType)
            ' An empty response means not checked out. That is the case when no row exists or when
            ' the row matches the caller's user, workstation and application exactly.
            If row Is Nothing OrElse _IsHeldBy(row, userId, workstation, applicationId) Then Return New CheckoutResponse()
            ' Users.Find looks the holder up by key; if no user row exists, the ?. leaves UserName
            ' as Nothing rather than failing.
            Return New CheckoutResponse With {.IsCheckedOut = True, .UserName = context.Users.Find(row.UserId)?.UserName, .Workstation = row.Workstation, .ApplicationId = row.ApplicationId}
        End Using
    End Function

    ' Only the caller's own checkout.
    Public Sub CheckIn(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        ' The guard passes when the item is free or held by the caller, and then any row for the
        ' item is deleted. When another holder has it, the call does nothing and throws nothing.
        If Not IsCheckedOut(itemId, itemType, userId, workstation, applicationId).IsCheckedOut Then CheckIn(itemId, itemType)
    End Sub

    ' Whoever holds it.
    Public Sub CheckIn(itemId As Integer, itemType As Integer)
        Using context = CreateContext()
            ' ExecuteDelete sends one DELETE at once, with no loading and no SaveChanges; matching
            ' no rows is not an error.
            context.Checkouts.Where(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType).ExecuteDelete()
        End Using
    End Sub

    Public Function GetCheckouts() As List(Of CheckOutItem)
        Using context = CreateContext()
            Dim items = context.Checkouts.OrderBy(Function(c) c.CheckOutDate).ToList()
            ' Each checkout gets its user name through one Find per row, after the list is loaded
            ' oldest first.
            items.ForEach(Sub(c) c.UserName = context.Users.Find(c.UserId)?.UserName)
            Return items
        End Using
    End Function

    Public Sub DeleteCheckout(checkoutId As Integer)
        Using context = CreateContext()
            ' The row is removed by its own checkout id, whoever holds it.
            context.Checkouts.Where(Function(c) c.CheckoutId = checkoutId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Private Methods "
    Private Shared Function _IsHeldBy(row As CheckOutItem, userId As Integer, workstation As String, applicationId As String) As Boolean
        ' All three must match: the same user on another workstation, or in another application,
        ' counts as someone else.
        Return row.UserId = userId AndAlso row.Workstation = workstation AndAlso row.ApplicationId = applicationId
    End Function
#End Region
End Class
