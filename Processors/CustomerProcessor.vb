Imports System.Text.RegularExpressions
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

''' <summary>Customers (account holders): groups, prepaid balance, sign-in, default source and return method.</summary>
Partial Public Class CustomerProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Customers "
    Public Function GetCustomers(criteria As CustomerCriteria) As List(Of Customer)
        Using context = CreateContext()
            Dim query = context.Customers.AsNoTracking()
            If Not criteria.IncludeInactiveCustomers Then query = query.Where(Function(c) c.Active)
            Dim customerId = criteria.CustomerId, groupId = criteria.GroupId
            If customerId.HasValue Then query = query.Where(Function(c) c.CustomerId = customerId.Value)
            If groupId.HasValue Then query = query.Where(Function(c) context.CustomerGroupMembers.Any(Function(m) m.CustomerId = c.CustomerId AndAlso m.GroupId = groupId.Value))
            Return query.OrderBy(Function(c) c.Name).Select(Function(c) New With {.Row = c, .GroupIds = context.CustomerGroupMembers.Where(Function(m) m.CustomerId = c.CustomerId).Select(Function(m) m.GroupId).ToList()}).
                AsEnumerable().Select(Function(r) _Copy(r.Row, New Customer With {.CustomerId = r.Row.CustomerId, .GroupIds = r.GroupIds})).ToList()
        End Using
    End Function

    Public Function GetCustomer(customerId As Integer) As Customer
        Return GetCustomers(New CustomerCriteria With {.CustomerId = customerId, .IncludeInactiveCustomers = True}).FirstOrDefault()
    End Function

    Public Function GetById(customerId As Integer) As CustomerEntity
        Using context = CreateContext()
            Return context.Customers.AsNoTracking().FirstOrDefault(Function(c) c.CustomerId = customerId)
        End Using
    End Function

    Public Function SaveCustomer(customer As Customer, ignoreValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            Dim name As String = If(customer.Name, String.Empty).Trim()
            If Not ignoreValidation Then
                If name.Length = 0 Then items.Add(New ValidationItem("Name", "The customer needs a name."))
                If context.Customers.Any(Function(c) c.Name = name AndAlso c.CustomerId <> customer.CustomerId) Then items.Add(New ValidationItem("Name", $"Another customer is named {name}."))
                If items.Count > 0 Then Return items
            End If
            Dim row = If(context.Customers.Find(customer.CustomerId), New CustomerEntity)
            If row.CustomerId = 0 Then context.Customers.Add(row)
            _Copy(customer, row)
            If String.IsNullOrEmpty(row.SelectionName) Then row.SelectionName = GetSelectionNameFromCustomerName(name)
            If Not String.IsNullOrEmpty(customer.Password) Then row.PasswordHash = New UtilitiesProcessor(ConnectionString).Hash(customer.Password)
            context.SaveChanges()
            customer.CustomerId = row.CustomerId
            customer.SelectionName = row.SelectionName
        End Using
        Return items
    End Function

    Public Function DeleteCustomer(customerId As Integer) As List(Of ValidationItem)
        Dim items = _InUse("CustomerId", customerId, ("documents", "customer_id"), ("receipts", "customer_id"))
        If items.Count > 0 Then Return items
        ' Its groups and account entries go with it (ON DELETE CASCADE).
        Using context = CreateContext()
            context.Customers.Where(Function(c) c.CustomerId = customerId).ExecuteDelete()
        End Using
        Return items
    End Function

    Public Function GetCustomerDropDownItems(criteria As CustomerCriteria) As List(Of StandardComboBoxItem)
        Dim items = GetCustomers(criteria).Select(Function(c) New StandardComboBoxItem(c.CustomerId, c.Name)).ToList()
        If criteria.IncludeBlankEntry Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.InitialEntryText, String.Empty)))
        Return items
    End Function

    ''' <summary>At most ten upper-case letters and digits of the name: "Abc Title Co." gives ABCTITLECO.</summary>
    Public Function GetSelectionNameFromCustomerName(customerName As String) As String
        Dim name As String = Regex.Replace(If(customerName, String.Empty).ToUpperInvariant(), "[^A-Z0-9]", String.Empty)
        Return name.Substring(0, Math.Min(name.Length, 10))
    End Function

    ''' <summary>The active customers; every user sees the same list.</summary>
    Public Function GetCustomerLookup(userId As Integer) As List(Of CustomerLookup)
        Return GetCustomers(New CustomerCriteria).Select(Function(c) New CustomerLookup With {.CustomerId = c.CustomerId, .Name = c.Name, .SelectionName = c.SelectionName}).ToList()
    End Function
#End Region
#Region " Groups "
    Public Sub AddCustomerGroup(customerId As Integer, groupId As Integer)
        Using context = CreateContext()
            context.Database.ExecuteSql($"INSERT INTO customer_group_members (customer_id, group_id) VALUES ({customerId}, {groupId}) ON CONFLICT DO NOTHING")
        End Using
    End Sub

    Public Sub DeleteCustomerGroup(customerId As Integer, groupId As Integer)
        Using context = CreateContext()
            context.CustomerGroupMembers.Where(Function(m) m.CustomerId = customerId AndAlso m.GroupId = groupId).ExecuteDelete()
        End Using
    End Sub

    Public Function GetGroupsForSelection(includeBlankEntry As Boolean, initialEntryText As String) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.CustomerGroups.OrderBy(Function(g) g.Name).Select(Function(g) New StandardComboBoxItem(g.CustomerGroupId, g.Name)).ToList()
            If includeBlankEntry Then items.Insert(0, New StandardComboBoxItem(0, If(initialEntryText, String.Empty)))
            Return items
        End Using
    End Function
#End Region
#Region " Balance And Sign-In "
    Public Function GetCustomerBalance(customerId As Integer, asOfDate As Date) As Decimal
        Using context = CreateContext()
            Return context.CustomerAccountEntries.Where(Function(e) e.CustomerId = customerId AndAlso e.EntryDate <= asOfDate).Sum(Function(e) e.Amount)
        End Using
    End Function

    Public Function GetAuthenticatedCustomer(email As String, password As String) As CustomerEntity
        If String.IsNullOrWhiteSpace(email) OrElse String.IsNullOrEmpty(password) Then Return Nothing
        Dim passwordHash As String = New UtilitiesProcessor(ConnectionString).Hash(password)
        Dim address As String = email.Trim().ToLowerInvariant()
        Using context = CreateContext()
            Return context.Customers.AsNoTracking().FirstOrDefault(Function(c) c.Email.ToLower() = address AndAlso c.Active AndAlso c.PasswordHash = passwordHash)
        End Using
    End Function
#End Region
#Region " Sources And Return Methods "
    Public Function GetNumberOfCustomersUsingSourceAsDefault(sourceId As Integer) As Integer
        Using context = CreateContext()
            Return context.Customers.Count(Function(c) c.DefaultSourceId = sourceId)
        End Using
    End Function

    Public Function GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodId As Integer) As Integer
        Using context = CreateContext()
            Return context.Customers.Count(Function(c) c.DefaultReturnMethodId = returnMethodId)
        End Using
    End Function

    Public Function CanDeleteSource(sourceId As Integer) As List(Of ValidationItem)
        Return _InUse("SourceId", sourceId, ("customers", "default_source_id"), ("documents", "source_id"))
    End Function

    Public Function CanDeleteReturnMethod(returnMethodId As Integer) As List(Of ValidationItem)
        Return _InUse("ReturnMethodId", returnMethodId, ("customers", "default_return_method_id"), ("documents", "return_method_id"))
    End Function
#End Region
#Region " Private Methods "
    ' Every field but the id and the password hash.
    Private Shared Function _Copy(Of T As CustomerEntity)(source As CustomerEntity, target As T) As T
        For Each prop In GetType(CustomerEntity).GetProperties().Where(Function(p) p.Name <> "CustomerId" AndAlso p.Name <> "PasswordHash")
            prop.SetValue(target, prop.GetValue(source))
        Next
        Return target
    End Function

    ' One item for each table whose column holds the id. Shared tables are read by SQL, as other areas map them.
    Private Function _InUse(propertyName As String, id As Integer, ParamArray uses As (Table As String, Column As String)()) As List(Of ValidationItem)
        Using context = CreateContext()
            Return uses.Select(Function(u) (u.Table, Count:=context.Database.SqlQueryRaw(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM {u.Table} WHERE {u.Column} = {{0}}", id).Single())).
                Where(Function(u) u.Count > 0).Select(Function(u) New ValidationItem(propertyName, $"{u.Count} row(s) of {u.Table} name it.")).ToList()
        End Using
    End Function
#End Region
End Class
