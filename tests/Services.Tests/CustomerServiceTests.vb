Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data
Imports Xunit

Public Class CustomerServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As CustomerService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New CustomerService(db.ConnectionString)
    End Sub

    Private Function _Add(name As String, Optional sourceId As Integer? = Nothing, Optional returnId As Integer? = Nothing) As Customer
        Dim customer As New Customer With {.Name = name, .DefaultSourceId = sourceId, .DefaultReturnMethodId = returnId, .Email = $"{Guid.NewGuid():N}@x.com", .Password = "pw"}
        Assert.Empty(_service.SaveCustomer(customer, False))
        Return customer
    End Function

    <Fact>
    Public Sub KeepCustomers_SaveFindListDelete()
        Dim customer = _Add("Abc Title Co.")
        Assert.Equal("ABCTITLECO", customer.SelectionName)
        Assert.Equal("Name", _service.SaveCustomer(New Customer With {.Name = "Abc Title Co."}, False).Single().PropertyName)
        Assert.Empty(_service.SaveCustomer(New Customer With {.Name = "Old", .Active = False}, True))
        Assert.Equal("Abc Title Co.", _service.GetById(customer.CustomerId).Name)
        Assert.Single(_service.GetCustomers(New CustomerCriteria With {.Name = "abc"}))
        Assert.Equal(1, _service.GetCustomers(New CustomerCriteria With {.IncludeInactiveCustomers = True}).Count - _service.GetCustomers(New CustomerCriteria).Count)
        Dim items = _service.GetCustomerBalance(New CustomerCriteria With {.IncludeBlankEntry = True, .InitialEntryText = "(any)"})
        Assert.Equal("(any)", items(0).Display)
        Assert.Equal(items.Count - 1, _service.GetCustomerDropDownItems(New CustomerCriteria).Count)
        Assert.Contains(_service.GetCustomerLookup(1), Function(l) l.SelectionName = "ABCTITLECO")
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO receipts (customer_id) VALUES ({customer.CustomerId})")
            context.Database.ExecuteSql($"INSERT INTO sources (name) VALUES ('Mail'), ('Counter')")
        End Using
        Assert.Single(_service.DeleteCustomer(customer.CustomerId))
        Dim other = _Add("Gone Bank")
        Assert.Empty(_service.DeleteCustomer(other.CustomerId))
        Assert.Equal({"", "Counter", "Mail"}, _service.GetSourcesForSelection(True).Select(Function(s) s.Display))
    End Sub

    <Fact>
    Public Sub InitializationInfo_EditListAndFormSettings()
        Dim customer = _Add("Init Bank")
        Assert.Equal("Init Bank", _service.GetEditCustomerInitializationInfo(customer.CustomerId).Customer.Name)
        Assert.True(_service.GetEditCustomerInitializationInfo(Nothing).IsNew)
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        For Each pair In {("customer_grid_view_settings", "cols"), ("customer_grid_size_height", "480"), ("customer_grid_size_width", "640"), ("customer_grid_location_x", "x")}
            utilities.SetOption(New OptionCriteria With {.OptionKey = pair.Item1, .OptionValue = pair.Item2, .UserId = 1})
        Next
        Dim list = _service.GetCustomerListInitializationInfo(1)
        Assert.Equal("All Customers", list.GroupSelections(0).Display)
        Assert.Equal("cols", list.GridViewSettings)
        Dim form = _service.GetCustomerListFormSettingsInitializationInfo(1)
        Assert.Equal(640, form.FormSizeWidth)
        Assert.Equal(0, form.FormLocationXCoordinate)
    End Sub

    <Fact>
    Public Sub Groups_AddDeleteFilter()
        Dim customer = _Add("Group Title")
        Dim groupId = _service.GetGroupsForSelection(False, "").First(Function(g) g.Display = "Banks").Value
        _service.AddCustomerGroup(customer.CustomerId, groupId)
        _service.AddCustomerGroup(customer.CustomerId, groupId)
        Assert.Equal({groupId}, _service.GetCustomers(New CustomerCriteria With {.GroupId = groupId}).Single().GroupIds)
        _service.DeleteCustomerGroup(customer.CustomerId, groupId)
        Assert.Empty(_service.GetCustomers(New CustomerCriteria With {.GroupId = groupId}))
    End Sub

    <Fact>
    Public Sub Balance_CountsEntriesUpToTheDate()
        Dim id = _Add("Prepaid Co").CustomerId
        Using context = _db.CreateContext()
            context.CustomerAccountEntries.AddRange({100D, -30.5D, -50D}.Select(Function(a, i) New CustomerAccountEntry With {.CustomerId = id, .EntryDate = #2024-01-01#.AddMonths(i), .Amount = a}))
            context.SaveChanges()
        End Using
        Assert.Equal(69.5D, _service.GetCustomerBalance(id, #2024-02-15#))
        Assert.Equal(0D, _service.GetCustomerBalance(id, #2023-12-31#))
    End Sub

    <Fact>
    Public Sub SignIn_OnlyWithTheRightPassword()
        Dim customer = _Add("Portal User")
        Assert.Equal(customer.CustomerId, _service.GetAuthenticatedCustomer(customer.Email.ToUpper(), "pw").CustomerId)
        Assert.Null(_service.GetAuthenticatedCustomer(customer.Email, "wrong"))
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_InUse()
        _Add("Uses Defaults", 901, 902)
        Assert.Equal(1, _service.GetNumberOfCustomersUsingSourceAsDefault(901))
        Assert.Equal(0, _service.GetNumberOfCustomersUsingReturnMethodAsDefault(901))
        Assert.Single(_service.CanDeleteSource(901))
        Assert.Empty(_service.CanDeleteSource(903))
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO documents (return_method_id) VALUES (904)")
        End Using
        Assert.Single(_service.CanDeleteReturnMethod(904))
    End Sub
End Class
