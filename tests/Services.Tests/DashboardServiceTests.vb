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
        _service.SaveDashboard(New DashboardEntity With {.Name = "County"})
        Dim mine As New DashboardEntity With {.Name = "county ", .DashboardType = DashboardTypes.User}
        ' "county " differs from "County" only by case and a trailing space. The test expects two
        ' problems, which renaming and setting UserId clear before the save.
        Assert.Equal(2, _service.ValidateDashboard(mine).Count)
        mine.Name = "Mine"
        mine.UserId = 1
        _service.SaveDashboard(mine)
        ' Name lookup ignores case; 0 is passed as the id to exclude.
        Assert.True(_service.DoesDashboardNameExist("MINE", 0))
        ' User 1 sees one more dashboard than user 2: the user dashboard "Mine".
        Assert.Equal(_service.GetUserDashboardList(2, "", "").Count + 1, _service.GetUserDashboardList(1, "", "").Count)
        _service.DeleteDashboard(mine.DashboardId)
        Assert.Null(_service.GetDashboardById(mine.DashboardId))
    End Sub

    <Fact>
    Public Sub Widgets()
        For Each userId In {2, CType(Nothing, Integer?)}
            ' User 2 and no user both see three widgets in total across categories.
            Assert.Equal(3, _service.GetWidgetCategories(New DashboardCriteria With {.FilterForSecurity = True, .UserId = userId}).Sum(Function(c) c.Widgets.Count))
        Next
        Dim widgetId = _service.GetWidgetIdFromInternalKey(4)
        ' Internal key 4 and the name "Receipts Today" must resolve to the same widget.
        Assert.Equal(widgetId, _service.GetWidgetIdFromName("Receipts Today"))
        Dim board As New DashboardEntity With {.Name = "Board"}
        _service.SaveDashboard(board)
        _service.SaveUserDashboardWidgets({New UserDashboardWidgetEntity With {.WidgetId = widgetId, .Name = "Day"}}.ToList(), board.DashboardId, Nothing)
        ' Widget names are checked without regard to case within one dashboard.
        Assert.True(_service.IsWidgetNameUsed("DAY", board.DashboardId))
        Assert.Equal((4, "Day"), (_service.GetDashboardWidgets(board.DashboardId).Single().InternalKey, _service.GetUserDashboardWidgets(2, board.DashboardId).Single().Name))
    End Sub
End Class
