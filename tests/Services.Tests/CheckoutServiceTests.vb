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
        ' A check from another workstation sees the hold and who has it.
        Dim held = _service.IsCheckedOut(10, 1, 2, "WS2", "Entry")
        Assert.Equal((True, "admin", "WS1", "Entry"), (held.IsCheckedOut, held.UserName, held.Workstation, held.ApplicationId))
        ' The holder, on the same workstation and application, is not treated as blocked.
        Assert.False(_service.IsCheckedOut(10, 1, 1, "WS1", "Entry").IsCheckedOut)
        ' The same holder under another application id is treated as blocked.
        Assert.True(_service.IsCheckedOut(10, 1, 1, "WS1", "Scan").IsCheckedOut)
        Assert.Throws(Of InvalidOperationException)(Sub() _service.CheckOut(10, 1, 2, "WS2", "Entry"))
        _service.CheckOut(20, 3, 1, "WS1", "Entry")
        _service.CheckOut(21, 3, 1, "WS1", "Entry")
        ' This check-in comes from a workstation other than WS1, and item 10 stays held, as the
        ' Single below shows.
        _service.CheckIn(10, 1, 2, "WS2", "Entry")
        _service.CheckIn(21, 3, 1, "WS1", "Entry")
        ' The two-argument overload releases item 20 without naming a workstation or application.
        _service.CheckIn(20, 3)
        Dim item = _service.GetCheckouts().Single()
        Assert.Equal((10, "admin"), (item.ItemId, item.UserName))
        _service.DeleteCheckout(item.CheckoutId)
        Assert.Empty(_service.GetCheckouts())
    End Sub
End Class
