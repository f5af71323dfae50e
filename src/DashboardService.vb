' Exposes dashboard and widget operations, mostly by forwarding each call to a DashboardProcessor,
' and uses a SecurityProcessor to filter widgets by permission. Both processors are built lazily
' from the connection string chosen at construction, so each one is created only when a method
' first needs it. The security processor is created only when GetWidgetCategories checks a widget
' that has a security key for a known user. GetWidgetCategories is the one method with its own
' logic: it fetches categories, removes widgets the user may not view, then drops categories left
' with no widgets.
Imports System.ServiceModel
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

Public Class DashboardService

    ''' <summary>
    ''' Read only in GetWidgetCategories, so most calls to this service never build a
    ''' SecurityProcessor.
    ''' </summary>
    Private _securityProcessor As Lazy(Of SecurityProcessor)
    Private _dashboardProcessor As Lazy(Of DashboardProcessor)
    ''' <summary>
    ''' A blank or whitespace value sends both loaders to the processors' parameterless
    ''' constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructors"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub
#End Region

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        ' Both factories read the same _connectionString, so the two processors are always built
        ' from the same connection choice.
        _dashboardProcessor = New Lazy(Of DashboardProcessor)(Function() _LoadDashboardProcessor())
        _securityProcessor = New Lazy(Of SecurityProcessor)(Function() _LoadSecurityProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadDashboardProcessor() As DashboardProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New DashboardProcessor()
        Return New DashboardProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadSecurityProcessor() As SecurityProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New SecurityProcessor()
        Return New SecurityProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub DeleteDashboard(dashboardId As Long)
        _dashboardProcessor.Value.DeleteDashboard(dashboardId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function DoesDashboardNameExist(dashboardName As String, dashboardIdToIgnore As Int32) As Boolean
        Return _dashboardProcessor.Value.DoesDashboardNameExist(dashboardName, dashboardIdToIgnore)
    End Function

    Public Function GetWidgetCategories(criteria As DashboardCriteria) As List(Of WidgetCategory)
        Dim returnValue As List(Of WidgetCategory)

        returnValue = _dashboardProcessor.Value.GetWidgetCategories(criteria)

        ' With FilterForSecurity set but no UserId, no secured widget is authorized.
        If criteria.FilterForSecurity Then
            ' Each category's Widgets collection is changed in place, so the objects the processor
            ' returned are altered rather than copied.
            For Each category In returnValue
                ' Removals are gathered here and applied after the inner loop, because removing
                ' from category.Widgets while enumerating it would break the enumeration.
                Dim filteredWidgets As New List(Of WidgetEntity)()

                ' Widgets with a blank ViewSecurityKeyId are never checked and are always kept;
                ' only keyed widgets can be filtered out.
                For Each widget In category.Widgets.Where(Function(item) Not String.IsNullOrWhiteSpace(item.ViewSecurityKeyId))
                    ' AndAlso short-circuits, so without a UserId the security processor is never
                    ' called or created. Example: widgets A (no key), B (key, allowed) and C (key,
                    ' denied) leave A and B in the category.
                    Dim isUserAuthorized As Boolean = criteria.UserId.HasValue AndAlso _securityProcessor.Value.IsUserAuthorized(criteria.UserId.Value, widget.ViewSecurityKeyId)

                    If Not isUserAuthorized Then
                        filteredWidgets.Add(widget)
                    End If
                Next

                If filteredWidgets.Any() Then
                    For Each widget In filteredWidgets
                        category.Widgets.Remove(widget)
                    Next
                End If
            Next

        End If

        ' Runs even when FilterForSecurity is False, so categories that arrive empty are dropped
        ' too; in the example, a category whose only widget was C disappears here.
        returnValue = returnValue.Where(Function(item) item.Widgets.Any()).ToList()

        Return returnValue
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function IsWidgetNameUsed(widgetName As String, dashboardId As Long) As Boolean
        Return _dashboardProcessor.Value.IsWidgetNameUsed(widgetName, dashboardId)
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so if the processor also takes it ByRef and assigns a new entity,
    ''' the caller's variable sees that new reference.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function SaveDashboard(ByRef currentDashboard As DashboardEntity) As List(Of DocuProCommon.Core.ValidationItem)
        Return _dashboardProcessor.Value.SaveDashboard(currentDashboard)
    End Function

    ''' <summary>
    ''' The nullable userId is passed through unchanged; this layer does not check whether it has a
    ''' value.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub SaveUserDashboardWidgets(currentUserDashboardWidgets As List(Of UserDashboardWidgetEntity), dashboardId As Long, userId As Integer?)
        _dashboardProcessor.Value.SaveUserDashboardWidgets(currentUserDashboardWidgets, dashboardId, userId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetDashboardWidgets(dashboardId As Long) As List(Of UserDashboardLoader)
        Return _dashboardProcessor.Value.GetDashboardWidgets(dashboardId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetUserDashboardList(userId As Int32, countyDashboardLayout As String, publicDashboardLayout As String) As List(Of DocuProCommon.POCO.UserDashboard)
        Return _dashboardProcessor.Value.GetUserDashboardList(userId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetUserDashboardWidgets(userId As Int32, dashboardId As Int32) As List(Of UserDashboardLoader)
        Return _dashboardProcessor.Value.GetUserDashboardWidgets(userId, dashboardId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetDashboardById(dashboardId As Long) As DashboardEntity
        Return _dashboardProcessor.Value.GetDashboardById(dashboardId)
    End Function

    ''' <summary>
    ''' Pure pass-through; the mapping from internal key to widget id lives in the processor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetWidgetIdFromInternalKey(internalId As Int32) As Int32
        Return _dashboardProcessor.Value.GetWidgetIdFromInternalKey(internalId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetWidgetIdFromName(widgetName As String) As Int32
        Return _dashboardProcessor.Value.GetWidgetIdFromName(widgetName)
    End Function

    ''' <summary>
    ''' Returns the same ValidationItem list type as SaveDashboard, without going through the save
    ''' call.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function ValidateDashboard(currentDashboard As DashboardEntity) As List(Of DocuProCommon.Core.ValidationItem)
        Return _dashboardProcessor.Value.ValidateDashboard(currentDashboard)
    End Function
#End Region
End Class
