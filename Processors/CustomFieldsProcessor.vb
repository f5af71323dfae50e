Imports DocuProCommon.Core
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

''' <summary>Custom field groups and their fields, which fee inputs can take their values from.</summary>
Partial Public Class CustomFieldsProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ''' <summary>
    ''' These are the data types GetFieldDataTypes offers, in this order; each item uses the same
    ''' string as its value and its text.
    ''' </summary>
    Private Shared ReadOnly _dataTypes As String() = {"Text", "Number", "Date", "Yes/No"}
#End Region
#Region " Custom Fields "
    ' Fields the group no longer holds are deleted, unless a fee input uses them.
    Public Function SaveCustomFieldGroup(fieldGroup As CustomFieldGroup, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            ' The trimmed name, with Nothing read as empty, serves validation only; the group is
            ' saved with its Name exactly as given.
            Dim groupId As Integer = fieldGroup.CustomFieldGroupId, name As String = If(fieldGroup.Name, String.Empty).Trim()
            Dim keptIds = fieldGroup.Fields.Select(Function(f) f.CustomFieldId).ToList()
            ' Dropped fields are those stored under this group whose ids are missing from the
            ' incoming fields. For a new group, groupId is 0, so only stored fields with group id
            ' 0 would count.
            Dim droppedIds = context.CustomFields.Where(Function(f) f.CustomFieldGroupId = groupId AndAlso Not keptIds.Contains(f.CustomFieldId)).Select(Function(f) f.CustomFieldId).ToList()
            Dim items As New List(Of ValidationItem)
            If doValidation Then
                ' Both sides are lower-cased in the query, so "Deeds" clashes with another group's
                ' "deeds".
                If name.Length = 0 OrElse context.CustomFieldGroups.Any(Function(g) g.CustomFieldGroupId <> groupId AndAlso g.Name.ToLower() = name.ToLower()) Then
                    items.Add(New ValidationItem("Name", "The name is required and must differ from the other groups'."))
                End If
                ' Other fields are compared by reference, not by name. With fields A "Date" and B
                ' "date", A is checked against ["date"] and B against ["Date"], so both are
                ' flagged.
                Dim others = Function(field As CustomField) fieldGroup.Fields.Where(Function(f) f IsNot field)
                items.AddRange(fieldGroup.Fields.SelectMany(Function(field) ValidateCustomField(field, others(field).Select(Function(f) f.Name).ToList(), others(field).Select(Function(f) f.SortOrder).ToList())))
                ' Each dropped field yields one item per fee input that uses it;
                ' CanDeleteCustomField opens its own context for this.
                items.AddRange(droppedIds.SelectMany(Function(id) CanDeleteCustomField(id)))
                ' Any item stops the save, so nothing is deleted or written.
                If items.Count > 0 Then Return items
            End If
            ' The deletes run at once as their own statement, ahead of and apart from SaveChanges.
            ' With doValidation False, no fee-input check has been made first.
            context.CustomFields.Where(Function(f) droppedIds.Contains(f.CustomFieldId)).ExecuteDelete()
            ' A group id of 0 means a new group: Add inserts it with its fields. Update marks the
            ' group and the fields reachable from it as changed; fields whose generated key is
            ' still unset are inserted instead.
            If groupId = 0 Then context.CustomFieldGroups.Add(fieldGroup) Else context.CustomFieldGroups.Update(fieldGroup)
            context.SaveChanges()
            Return items
        End Using
    End Function

    Public Function GetCustomFieldsGroupList() As List(Of CustomFieldGroup)
        Using context = CreateContext()
            ' The filtered Include sorts each group's fields by SortOrder, the groups are sorted
            ' by name, and nothing is tracked.
            Return context.CustomFieldGroups.AsNoTracking().Include(Function(g) g.Fields.OrderBy(Function(f) f.SortOrder)).OrderBy(Function(g) g.Name).ToList()
        End Using
    End Function

    ' Fee inputs that took a value from the group's fields no longer do.
    Public Sub DeleteCustomFieldGroup(fieldGroup As CustomFieldGroup)
        Using context = CreateContext()
            Dim groupId As Integer = fieldGroup.CustomFieldGroupId
            ' This is a query, not a list, so it runs as a subquery in both statements below.
            Dim fields = context.CustomFields.Where(Function(f) f.CustomFieldGroupId = groupId)
            ' Fee inputs are cleared first, then fields, then the group. Each statement runs at
            ' once, so rows that point at others go before the rows they point at. CType(Nothing,
            ' Integer?) makes SetProperty write NULL.
            context.FeeInputs.Where(Function(f) fields.Any(Function(x) x.CustomFieldId = f.CustomFieldId)).ExecuteUpdate(Sub(u) u.SetProperty(Function(f) f.CustomFieldId, CType(Nothing, Integer?)))
            fields.ExecuteDelete()
            context.CustomFieldGroups.Where(Function(g) g.CustomFieldGroupId = groupId).ExecuteDelete()
        End Using
    End Sub

    Public Function CanDeleteCustomField(customFieldId As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            ' The first ToList brings the codes into memory, so the messages are formatted there
            ' rather than in SQL. An empty result means the field can be deleted.
            Return context.FeeInputs.Where(Function(f) f.CustomFieldId = customFieldId).Select(Function(f) f.Code).ToList().
                Select(Function(code) New ValidationItem("CustomFieldId", $"The fee input {code} uses this custom field.")).ToList()
        End Using
    End Function

    ''' <summary>
    ''' No database is used here: the caller supplies the other fields' names and sort orders.
    ''' </summary>
    Public Function ValidateCustomField(customField As CustomField, otherFieldsList As List(Of String), otherSortList As List(Of Integer)) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Dim name As String = If(customField.Name, String.Empty).Trim()
        ' Other names are trimmed and compared ignoring case; a Nothing name in the list never
        ' equals the non-empty trimmed name.
        If name.Length = 0 OrElse otherFieldsList.Any(Function(n) String.Equals(n?.Trim(), name, StringComparison.OrdinalIgnoreCase)) Then
            items.Add(New ValidationItem("Name", "The field name is required and must differ from the others."))
        End If
        ' Any repeat counts, 0 included: two fields both at sort order 1 each get this item.
        If otherSortList.Contains(customField.SortOrder) Then items.Add(New ValidationItem("SortOrder", $"Another field has the sort order {customField.SortOrder}."))
        Return items
    End Function

    Public Function GetFieldDataTypes(includeBlankFirstItem As Boolean) As List(Of StringValueComboBoxItem)
        ' With the blank entry the list is "", Text, Number, Date, Yes/No, which is five items;
        ' without it, the four types.
        Return If(includeBlankFirstItem, {String.Empty}, {}).Concat(_dataTypes).Select(Function(t) New StringValueComboBoxItem(t, t)).ToList()
    End Function
#End Region
End Class
