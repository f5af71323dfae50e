Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Xunit

Public Class DashboardServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As DashboardService

    Public Sub New(db As DatabaseFixture)
        _service = New DashboardService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Dashboards()
        Dim county As New DashboardEntity With {.Name = "County"}, mine As New DashboardEntity With {.Name = "county ", .DashboardType = DashboardTypes.User}
        Assert.Empty(_service.SaveDashboard(county))
        Assert.Equal({"Name", "UserId"}, _service.ValidateDashboard(mine).Select(Function(v) v.PropertyName))
        mine.Name = "Mine"
        mine.UserId = 1
        _service.SaveDashboard(mine)
        Assert.True(_service.DoesDashboardNameExist("MINE", 0))
        Assert.Equal((2, 1), (_service.GetUserDashboardList(1, "", "").Count, _service.GetUserDashboardList(2, "", "").Count))
        _service.DeleteDashboard(mine.DashboardId)
        Assert.Null(_service.GetDashboardById(mine.DashboardId))
    End Sub

    <Fact>
    Public Sub Widgets()
        ' User 2 holds no rights, so the two secured widgets go.
        Dim count = Function(userId As Integer?) _service.GetWidgetCategories(New DashboardCriteria With {.FilterForSecurity = True, .UserId = userId}).Sum(Function(c) c.Widgets.Count)
        Assert.Equal(count(Nothing) - 2, count(2))
        Dim widgetId = _service.GetWidgetIdFromInternalKey(4)
        Assert.Equal(widgetId, _service.GetWidgetIdFromName("Receipts Today"))
        Dim board As New DashboardEntity With {.Name = "Board"}
        _service.SaveDashboard(board)
        For Each userId In New Integer?() {Nothing, 2}
            _service.SaveUserDashboardWidgets({New UserDashboardWidgetEntity With {.WidgetId = widgetId, .Name = $"W{userId}"}}.ToList(), board.DashboardId, userId)
        Next
        Assert.True(_service.IsWidgetNameUsed("w", board.DashboardId))
        Assert.Equal(4, _service.GetDashboardWidgets(board.DashboardId).Single().InternalKey)
        Assert.Equal({"W2", "W"}, {2, 1}.Select(Function(u) _service.GetUserDashboardWidgets(u, CInt(board.DashboardId)).Single().Name))
    End Sub
End Class
