Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

Partial Public Class DashboardProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Dashboards "
    Public Function SaveDashboard(ByRef currentDashboard As DashboardEntity) As List(Of ValidationItem)
        ' Validation runs first, and nothing is written when it fails.
        Dim items = ValidateDashboard(currentDashboard)
        If items.Count > 0 Then Return items
        Using context = CreateContext()
            ' Update marks a dashboard with an unset generated key for insert and any other for
            ' update; either way the same object holds its key after SaveChanges.
            context.Update(currentDashboard)
            context.SaveChanges()
        End Using
        Return items
    End Function

    Public Function ValidateDashboard(currentDashboard As DashboardEntity) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        ' CInt narrows the Long id and throws OverflowException above Integer.MaxValue. Name
        ' clashes are checked trimmed and ignoring case.
        If String.IsNullOrWhiteSpace(currentDashboard.Name) OrElse DoesDashboardNameExist(currentDashboard.Name, CInt(currentDashboard.DashboardId)) Then
            items.Add(New ValidationItem(NameOf(DashboardEntity.Name), "Give the dashboard a name that no other has."))
        End If
        ' Only user dashboards need a user; other dashboard types may leave UserId as Nothing.
        If currentDashboard.DashboardType = DashboardTypes.User AndAlso currentDashboard.UserId Is Nothing Then
            items.Add(New ValidationItem(NameOf(DashboardEntity.UserId), "A user's dashboard needs its user."))
        End If
        Return items
    End Function

    Public Function DoesDashboardNameExist(dashboardName As String, dashboardIdToIgnore As Integer) As Boolean
        ' Only the given name is trimmed, while both sides are lower-cased, so "Sales " clashes
        ' with a stored "sales".
        Dim name As String = If(dashboardName, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            Return context.Dashboards.Any(Function(d) d.DashboardId <> dashboardIdToIgnore AndAlso d.Name.ToLower() = name)
        End Using
    End Function

    Public Function GetDashboardById(dashboardId As Long) As DashboardEntity
        Using context = CreateContext()
            ' Nothing is returned when no dashboard has the id; the entity is not tracked.
            Return context.Dashboards.AsNoTracking().FirstOrDefault(Function(d) d.DashboardId = dashboardId)
        End Using
    End Function

    ' Its placed widgets go with it (ON DELETE CASCADE).
    Public Sub DeleteDashboard(dashboardId As Long)
        Using context = CreateContext()
            ' Deletes at once, without loading the dashboard.
            context.Dashboards.Where(Function(d) d.DashboardId = dashboardId).ExecuteDelete()
        End Using
    End Sub

    Public Function GetUserDashboardList(userId As Integer) As List(Of UserDashboard)
        Using context = CreateContext()
            ' Every non-user dashboard is listed for all users, along with the user's own
            ' dashboards, ordered by type and then by name.
            Return context.Dashboards.Where(Function(d) d.DashboardType <> DashboardTypes.User OrElse d.UserId.Value = userId).
                OrderBy(Function(d) d.DashboardType).ThenBy(Function(d) d.Name).
                Select(Function(d) New UserDashboard With {.DashboardId = d.DashboardId, .Name = d.Name, .DashboardType = d.DashboardType}).ToList()
        End Using
    End Function
#End Region
#Region " Widgets "
    ' The service filters them by the user's rights.
    Public Function GetWidgetCategories(criteria As DashboardCriteria) As List(Of WidgetCategory)
        Using context = CreateContext()
            Return context.WidgetCategories.Include(Function(c) c.Widgets).AsNoTracking().OrderBy(Function(c) c.Name).ToList()
        End Using
    End Function

    Public Function IsWidgetNameUsed(widgetName As String, dashboardId As Long) As Boolean
        Dim name As String = If(widgetName, String.Empty).Trim().ToLower()
        Using context = CreateContext()
            ' The name is checked across every layout of the dashboard, the dashboard's own and
            ' each user's alike.
            Return context.UserDashboardWidgets.Any(Function(w) w.DashboardId = dashboardId AndAlso w.Name.ToLower() = name)
        End Using
    End Function

    ' 0 when no widget has the key (or, below, the name).
    Public Function GetWidgetIdFromInternalKey(internalId As Integer) As Integer
        Using context = CreateContext()
            ' The projected Integer gives 0 when nothing matches.
            Return context.Widgets.Where(Function(w) w.InternalKey = internalId).Select(Function(w) w.WidgetId).FirstOrDefault()
        End Using
    End Function

    Public Function GetWidgetIdFromName(widgetName As String) As Integer
        Using context = CreateContext()
            Return context.Widgets.Where(Function(w) w.Name = widgetName).Select(Function(w) w.WidgetId).FirstOrDefault()
        End Using
    End Function

    Public Function GetDashboardWidgets(dashboardId As Long) As List(Of UserDashboardLoader)
        ' Passing Nothing for the user selects the rows whose UserId is null, which is the
        ' dashboard's own layout.
        Return _Loaders(dashboardId, Nothing)
    End Function

    ' The dashboard's own layout while the user has none.
    Public Function GetUserDashboardWidgets(userId As Integer, dashboardId As Integer) As List(Of UserDashboardLoader)
        Dim loaders = _Loaders(dashboardId, userId)
        ' Example: if user 5 has no placed widgets on the dashboard, a second query returns the
        ' dashboard's own layout.
        Return If(loaders.Count > 0, loaders, _Loaders(dashboardId, Nothing))
    End Function

    ' The widgets become the user's layout (Nothing: the dashboard's own).
    Public Sub SaveUserDashboardWidgets(currentUserDashboardWidgets As List(Of UserDashboardWidgetEntity), dashboardId As Long, userId As Integer?)
        Using context = CreateContext()
            ' The old layout for this scope is removed and the new one added, both saved by one
            ' SaveChanges.
            context.UserDashboardWidgets.RemoveRange(_Placed(context, dashboardId, userId))
            For Each widget In currentUserDashboardWidgets
                ' Resetting the id makes each widget a new row even if it was loaded from another
                ' layout, so saving the dashboard's layout as a user's copies it. The caller's
                ' objects are changed in place.
                widget.UserDashboardWidgetId = 0
                widget.DashboardId = dashboardId
                widget.UserId = userId
                context.UserDashboardWidgets.Add(widget)
            Next
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Private Methods "
    Private Shared Function _Placed(context As DocuProContext, dashboardId As Long, userId As Integer?) As IQueryable(Of UserDashboardWidgetEntity)
        Dim placed = context.UserDashboardWidgets.Where(Function(w) w.DashboardId = dashboardId)
        ' Two separate Where clauses are used, so the query asks either for the user's rows or for
        ' rows with a null UserId.
        Return If(userId.HasValue, placed.Where(Function(w) w.UserId.Value = userId.Value), placed.Where(Function(w) w.UserId Is Nothing))
    End Function

    Private Function _Loaders(dashboardId As Long, userId As Integer?) As List(Of UserDashboardLoader)
        Using context = CreateContext()
            ' The inner join drops placed widgets whose WidgetId has no widget row. The name comes
            ' from the placement and the key from the widget, ordered by row and then by column.
            Return (From w In _Placed(context, dashboardId, userId) Join widget In context.Widgets On w.WidgetId Equals widget.WidgetId
                    Order By w.Row, w.Column
                    Select New UserDashboardLoader With {.WidgetId = w.WidgetId, .InternalKey = widget.InternalKey, .Name = w.Name, .Row = w.Row, .Column = w.Column}).ToList()
        End Using
    End Function
#End Region
End Class
