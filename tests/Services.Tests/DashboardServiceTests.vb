Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Xunit

Public Class DashboardServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture, _service As DashboardService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New DashboardService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Dashboards_SaveValidateListAndDelete()
        Dim county As New DashboardEntity With {.Name = "County"}
        Assert.Empty(_service.SaveDashboard(county))
        Dim mine As New DashboardEntity With {.Name = "county ", .DashboardType = DashboardTypes.User}
        Assert.Equal({"Name", "UserId"}, _service.ValidateDashboard(mine).Select(Function(v) v.PropertyName))
        mine.Name = "Mine"
        mine.UserId = 1
        Assert.Empty(_service.SaveDashboard(mine))
        Assert.True(_service.DoesDashboardNameExist("MINE", 0))
        Assert.Equal(2, _service.GetUserDashboardList(1, "", "").Count)
        Assert.Single(_service.GetUserDashboardList(2, "", ""))
        _service.DeleteDashboard(mine.DashboardId)
        Assert.Null(_service.GetDashboardById(mine.DashboardId))
        Assert.Equal("County", _service.GetDashboardById(county.DashboardId).Name)
    End Sub

    <Fact>
    Public Sub Widgets_FilteredLookedUpAndPlaced()
        Using context = _db.CreateContext()
            context.Users.Add(New UserEntity With {.UserName = "clerk", .Active = True})
            context.SaveChanges()
        End Using
        Dim clerk As Integer = 2
        Dim all = _service.GetWidgetCategories(New DashboardCriteria()).SelectMany(Function(c) c.Widgets).Count()
        Assert.Equal(all - 2, _service.GetWidgetCategories(New DashboardCriteria With {.FilterForSecurity = True, .UserId = clerk}).SelectMany(Function(c) c.Widgets).Count())
        Dim widgetId = _service.GetWidgetIdFromInternalKey(4)
        Assert.Equal(widgetId, _service.GetWidgetIdFromName("Receipts Today"))
        Dim board As New DashboardEntity With {.Name = "Board"}
        _service.SaveDashboard(board)
        _service.SaveUserDashboardWidgets({New UserDashboardWidgetEntity With {.WidgetId = widgetId, .Name = "Cash"}}.ToList(), board.DashboardId, Nothing)
        Assert.True(_service.IsWidgetNameUsed("cash", board.DashboardId))
        Assert.Equal(4, _service.GetDashboardWidgets(board.DashboardId).Single().InternalKey)
        _service.SaveUserDashboardWidgets({New UserDashboardWidgetEntity With {.WidgetId = widgetId, .Name = "Mine", .Row = 1}}.ToList(), board.DashboardId, clerk)
        Assert.Equal("Mine", _service.GetUserDashboardWidgets(clerk, CInt(board.DashboardId)).Single().Name)
        Assert.Equal("Cash", _service.GetUserDashboardWidgets(1, CInt(board.DashboardId)).Single().Name)
    End Sub
End Class
