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

    Private Function _Add(name As String, Optional sourceId As Integer? = Nothing) As Customer
        Dim customer As New Customer With {.Name = name, .DefaultSourceId = sourceId, .Email = $"{name}@x.com", .Password = "pw"}
        Assert.Empty(_service.SaveCustomer(customer, False))
        Return customer
    End Function

    Private Sub _Sql(sql As FormattableString)
        Using context = _db.CreateContext()
            context.Database.ExecuteSql(sql)
        End Using
    End Sub

    <Fact>
    Public Sub KeepCustomers_SaveFindListDelete()
        Dim customer = _Add("Abc Title Co.")
        Assert.Equal("ABCTITLECO", customer.SelectionName)
        Assert.Single(_service.SaveCustomer(New Customer With {.Name = "Abc Title Co."}, False))
        Assert.Empty(_service.SaveCustomer(New Customer With {.Name = "Old", .Active = False}, True))
        Assert.Equal("Abc Title Co.", _service.GetById(customer.CustomerId).Name)
        Assert.Equal(1, _service.GetCustomers(New CustomerCriteria With {.IncludeInactiveCustomers = True}).Count - _service.GetCustomers(New CustomerCriteria).Count)
        Assert.Equal("(any)", _service.GetCustomerBalance(New CustomerCriteria With {.IncludeBlankEntry = True, .InitialEntryText = "(any)"})(0).Display)
        Assert.Contains(_service.GetCustomerDropDownItems(New CustomerCriteria), Function(i) i.Value = customer.CustomerId)
        Assert.Contains(_service.GetCustomerLookup(1), Function(l) l.SelectionName = "ABCTITLECO")
        Assert.Equal("Abc Title Co.", _service.GetEditCustomerInitializationInfo(customer.CustomerId).Customer.Name)
        Assert.True(_service.GetEditCustomerInitializationInfo(Nothing).IsNew)
        _Sql($"INSERT INTO receipts (customer_id) VALUES ({customer.CustomerId})")
        Assert.Single(_service.DeleteCustomer(customer.CustomerId))
        Assert.Empty(_service.DeleteCustomer(_Add("Gone Bank").CustomerId))
    End Sub

    <Fact>
    Public Sub ListInitializationInfo_SourcesOptionsAndFormSettings()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        For Each pair In {("customer_grid_view_settings", "cols"), ("customer_grid_size_height", "480"), ("customer_grid_size_width", "640")}
            utilities.SetOption(New OptionCriteria With {.OptionKey = pair.Item1, .OptionValue = pair.Item2, .UserId = 1})
        Next
        _Sql($"INSERT INTO sources (name) VALUES ('Mail')")
        Dim list = _service.GetCustomerListInitializationInfo(1)
        Assert.Equal({"All Customers", "cols"}, {list.GroupSelections(0).Display, list.GridViewSettings})
        Assert.Equal(640, _service.GetCustomerListFormSettingsInitializationInfo(1).FormSizeWidth)
        Assert.Equal({"", "Mail"}, _service.GetSourcesForSelection(True).Select(Function(s) s.Display))
    End Sub

    <Fact>
    Public Sub Groups_AddDelete()
        Dim id = _Add("Group Title").CustomerId
        Dim groupId = _service.GetGroupsForSelection(False, "").First(Function(g) g.Display = "Banks").Value
        _service.AddCustomerGroup(id, groupId)
        _service.AddCustomerGroup(id, groupId)
        Assert.Equal({groupId}, _service.GetCustomers(New CustomerCriteria With {.GroupId = groupId}).Single().GroupIds)
        _service.DeleteCustomerGroup(id, groupId)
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
    End Sub

    <Fact>
    Public Sub SignIn_OnlyWithTheRightPassword()
        Dim customer = _Add("Portal User")
        Assert.Equal(customer.CustomerId, _service.GetAuthenticatedCustomer(customer.Email.ToUpper(), "pw").CustomerId)
        Assert.Null(_service.GetAuthenticatedCustomer(customer.Email, "wrong"))
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_InUse()
        _Add("Uses Defaults", 901)
        Assert.Equal(1, _service.GetNumberOfCustomersUsingSourceAsDefault(901))
        Assert.Equal(0, _service.GetNumberOfCustomersUsingReturnMethodAsDefault(901))
        Assert.Single(_service.CanDeleteSource(901))
        _Sql($"INSERT INTO documents (return_method_id) VALUES (904)")
        Assert.Single(_service.CanDeleteReturnMethod(904))
    End Sub
End Class
