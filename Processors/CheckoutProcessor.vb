Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' Checkouts: an item (an id of an item type) held by one user at one workstation in one
''' application, so that no one else edits it meanwhile.
''' </summary>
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
    ''' <summary>
    ''' Checks the item out to the caller. Checking out again what the caller holds renews the date;
    ''' an item that someone else holds is refused.
    ''' </summary>
    Public Sub CheckOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        Using context = CreateContext()
            Dim row = context.Checkouts.FirstOrDefault(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType)
            If row Is Nothing Then
                row = New Checkout With {.ItemId = itemId, .ItemType = itemType, .UserId = userId, .Workstation = workstation, .ApplicationId = applicationId}
                context.Checkouts.Add(row)
            ElseIf Not _IsHeldBy(row, userId, workstation, applicationId) Then
                Throw New InvalidOperationException($"Item {itemId} of type {itemType} is checked out by user {row.UserId} on {row.Workstation}.")
            End If
            row.CheckOutDate = Now
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Whether someone other than this user, at this workstation, in this application, holds the item.</summary>
    Public Function IsCheckedOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As CheckoutResponse
        Using context = CreateContext()
            Dim found = (From c In context.Checkouts
                         Where c.ItemId = itemId AndAlso c.ItemType = itemType
                         Select c, UserName = context.Users.Where(Function(u) u.UserId = c.UserId).Select(Function(u) u.UserName).FirstOrDefault()).FirstOrDefault()
            If found Is Nothing OrElse _IsHeldBy(found.c, userId, workstation, applicationId) Then Return New CheckoutResponse()
            Return New CheckoutResponse With {
                .IsCheckedOut = True,
                .UserId = found.c.UserId,
                .UserName = found.UserName,
                .Workstation = found.c.Workstation,
                .ApplicationId = found.c.ApplicationId,
                .CheckOutDate = found.c.CheckOutDate}
        End Using
    End Function

    ''' <summary>Checks in the item only where this user, at this workstation, in this application, holds it.</summary>
    Public Sub CheckIn(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        Using context = CreateContext()
            Dim row = context.Checkouts.FirstOrDefault(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType)
            If row Is Nothing OrElse Not _IsHeldBy(row, userId, workstation, applicationId) Then Return
            context.Checkouts.Remove(row)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Checks in the item whoever holds it.</summary>
    Public Sub CheckIn(itemId As Integer, itemType As Integer)
        Using context = CreateContext()
            context.Checkouts.Where(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType).ExecuteDelete()
        End Using
    End Sub

    Public Function GetCheckouts() As List(Of CheckOutItem)
        Using context = CreateContext()
            Return (From c In context.Checkouts
                    Order By c.CheckOutDate
                    Select New CheckOutItem With {
                        .CheckoutId = c.CheckoutId,
                        .ItemId = c.ItemId,
                        .ItemType = c.ItemType,
                        .UserId = c.UserId,
                        .UserName = context.Users.Where(Function(u) u.UserId = c.UserId).Select(Function(u) u.UserName).FirstOrDefault(),
                        .Workstation = c.Workstation,
                        .ApplicationId = c.ApplicationId,
                        .CheckOutDate = c.CheckOutDate}).ToList()
        End Using
    End Function

    Public Sub DeleteCheckout(checkoutId As Integer)
        Using context = CreateContext()
            context.Checkouts.Where(Function(c) c.CheckoutId = checkoutId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Private Methods "
    Private Shared Function _IsHeldBy(row As Checkout, userId As Integer, workstation As String, applicationId As String) As Boolean
        Return row.UserId = userId AndAlso
            String.Equals(row.Workstation, workstation, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(row.ApplicationId, applicationId, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region
End Class
