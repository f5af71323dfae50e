Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class CustomerServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As CustomerService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New CustomerService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Each customer gets a distinct email built from its name and the password "pw", which the
    ''' sign-in test uses.
    ''' </summary>
    Private Function _Add(name As String, Optional sourceId As Integer? = Nothing) As Customer
        Dim customer As New Customer With {.Name = name, .DefaultSourceId = sourceId, .Email = $"{name}@x.com", .Password = "pw"}
        Assert.Empty(_service.SaveCustomer(customer, False))
        Return customer
    End Function

    ''' <summary>
    ''' ExecuteSql sends the interpolated values as parameters. It inserts rows that the services
    ''' never write.
    ''' </summary>
    Private Sub _Sql(sql As FormattableString)
        Using context = _db.CreateContext()
            context.Database.ExecuteSql(sql)
        End Using
    End Sub

    <Fact>
    Public Sub KeepCustomers_SaveFindListDelete()
        Dim customer = _Add("Abc Title Co.")
        ' SelectionName is the name upper-cased with spaces and punctuation dropped: "Abc Title
        ' Co." becomes "ABCTITLECO".
        Assert.Equal("ABCTITLECO", customer.SelectionName)
        ' A second customer with the same name yields exactly one problem.
        Assert.Single(_service.SaveCustomer(New Customer With {.Name = "Abc Title Co."}, False))
        Assert.Empty(_service.SaveCustomer(New Customer With {.Name = "Old", .Active = False}, True))
        ' The inactive "Old" appears only with IncludeInactiveCustomers, so the two counts differ
        ' by 1.
        Assert.Equal(1, _service.GetCustomers(New CustomerCriteria With {.IncludeInactiveCustomers = True}).Count - _service.GetCustomers(New CustomerCriteria).Count)
        Assert.Equal("(any)", _service.GetCustomerBalance(New CustomerCriteria With {.IncludeBlankEntry = True, .InitialEntryText = "(any)"})(0).Display)
        Assert.Contains(_service.GetCustomerLookup(1), Function(l) l.SelectionName = "ABCTITLECO")
        Assert.Equal({customer.Name, customer.Name}, {_service.GetById(customer.CustomerId).Name, _service.GetEditCustomerInitializationInfo(customer.CustomerId).Customer.Name})
        ' Stores per-user grid settings for user 1; they are read back below as "cols".
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "customer_grid_view_settings", .OptionValue = "cols", .UserId = 1})
        _Sql($"INSERT INTO sources (name) VALUES ('Mail')")
        Dim list = _service.GetCustomerListInitializationInfo(1)
        ' The source inserted directly through SQL comes back as the second selection entry.
        Assert.Equal({"All Customers", "cols", "Mail"}, {list.GroupSelections(0).Display, list.GridViewSettings, _service.GetSourcesForSelection(True)(1).Display})
        ' The list info carries the same group selections as the edit info for a new customer.
        Assert.Equal(_service.GetEditCustomerInitializationInfo(Nothing).GroupSelections.Select(Function(g) g.Display), list.EditCustomerInitializationInfo.GroupSelections.Select(Function(g) g.Display))
        ' No form size has been saved, so the width reads as 0.
        Assert.Equal(0, _service.GetCustomerListFormSettingsInitializationInfo(1).FormSizeWidth)
        ' A receipt that references the customer makes DeleteCustomer return one problem instead
        ' of deleting.
        _Sql($"INSERT INTO receipts (customer_id) VALUES ({customer.CustomerId})")
        Assert.Single(_service.DeleteCustomer(customer.CustomerId))
        ' A customer with nothing referencing it deletes with no problems.
        Assert.Empty(_service.DeleteCustomer(_Add("Gone Bank").CustomerId))
    End Sub

    <Fact>
    Public Sub Groups_AddDelete()
        Dim id = _Add("Group Title").CustomerId
        Dim banks = _service.GetGroupsForSelection(False, "").First(Function(g) g.Display = "Banks").Value
        _service.AddCustomerGroup(id, banks)
        ' Adding the same group twice still leaves one membership, as GroupIds shows.
        _service.AddCustomerGroup(id, banks)
        Assert.Equal({banks}, _service.GetCustomers(New CustomerCriteria With {.GroupId = banks}).Single().GroupIds)
        _service.DeleteCustomerGroup(id, banks)
        Assert.Empty(_service.GetCustomers(New CustomerCriteria With {.GroupId = banks}))
    End Sub

    <Fact>
    Public Sub Balance_CountsEntriesUpToTheDate()
        Dim id = _Add("Prepaid Co").CustomerId
        _Sql($"INSERT INTO customer_account_entries (customer_id, entry_date, amount) VALUES ({id}, '2024-01-01', 100), ({id}, '2024-02-01', -30.5), ({id}, '2024-03-01', -50)")
        ' 100 - 30.5 = 69.5. The March entry falls after the cut-off date and is left out.
        Assert.Equal(69.5D, _service.GetCustomerBalance(id, #2024-02-15#))
    End Sub

    <Fact>
    Public Sub SignIn_OnlyWithTheRightPassword()
        Dim customer = _Add("Portal User")
        ' The email is upper-cased but still matches, so the lookup ignores case.
        Assert.Equal(customer.CustomerId, _service.GetAuthenticatedCustomer(customer.Email.ToUpper(), "pw").CustomerId)
        Assert.Null(_service.GetAuthenticatedCustomer(customer.Email, "wrong"))
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_InUse()
        _Add("Uses Defaults", 901)
        _Sql($"INSERT INTO documents (return_method_id) VALUES (904)")
        ' 901 is set only as the default source, so no customer uses it as a default return
        ' method.
        Assert.Equal({1, 0}, {_service.GetNumberOfCustomersUsingSourceAsDefault(901), _service.GetNumberOfCustomersUsingReturnMethodAsDefault(901)})
        ' Source 901 is blocked by the customer's default, and return method 904 by the document
        ' row inserted above.
        Assert.Equal({1, 1}, {_service.CanDeleteSource(901).Count, _service.CanDeleteReturnMethod(904).Count})
    End Sub
End Class
