Imports Xunit

Public Class CheckoutServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As CheckoutService

    Public Sub New(db As DatabaseFixture)
        _service = New CheckoutService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub CheckOutAndIn()
        _service.CheckOut(10, 1, 1, "WS1", "Entry")
        Dim held = _service.IsCheckedOut(10, 1, 2, "WS2", "Entry")
        Assert.True(held.IsCheckedOut)
        Assert.Equal(("admin", "WS1", "Entry"), (held.UserName, held.Workstation, held.ApplicationId))
        Assert.False(_service.IsCheckedOut(10, 1, 1, "WS1", "Entry").IsCheckedOut)
        Assert.True(_service.IsCheckedOut(10, 1, 1, "WS1", "Scanning").IsCheckedOut)
        Assert.False(_service.IsCheckedOut(10, 2, 2, "WS2", "Entry").IsCheckedOut)
        Assert.Throws(Of InvalidOperationException)(Sub() _service.CheckOut(10, 1, 2, "WS2", "Entry"))
        _service.CheckIn(10, 1, 2, "WS2", "Entry")
        Assert.True(_service.IsCheckedOut(10, 1, 2, "WS2", "Entry").IsCheckedOut)
        _service.CheckIn(10, 1, 1, "WS1", "Entry")
        Assert.False(_service.IsCheckedOut(10, 1, 2, "WS2", "Entry").IsCheckedOut)
    End Sub

    <Fact>
    Public Sub CheckInAnyHolder_ListAndDelete()
        _service.CheckOut(20, 3, 1, "WS1", "Entry")
        _service.CheckOut(21, 3, 1, "WS1", "Entry")
        _service.CheckIn(20, 3)
        Dim item = _service.GetCheckouts().Single(Function(c) c.ItemType = 3)
        Assert.Equal((21, "admin"), (item.ItemId, item.UserName))
        _service.DeleteCheckout(item.CheckoutId)
        Assert.DoesNotContain(_service.GetCheckouts(), Function(c) c.ItemType = 3)
    End Sub
End Class
