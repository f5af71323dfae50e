Imports DocuProCommon.POCO
Imports Xunit

Public Class CustomFieldsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As CustomFieldsService
    Private ReadOnly _receipts As ReceiptService

    Public Sub New(db As DatabaseFixture)
        _service = New CustomFieldsService(db.ConnectionString)
        _receipts = New ReceiptService(db.ConnectionString)
    End Sub

    Private Shared Function _Field(name As String, sortOrder As Integer) As CustomField
        Return New CustomField With {.Name = name, .DataType = "Text", .SortOrder = sortOrder}
    End Function

    <Fact>
    Public Sub Groups_SaveListDelete_FieldInUseKept_FieldsValidated()
        ' The sort orders are given in reverse, so the read-back order shows the fields are sorted
        ' by SortOrder.
        Dim group As New CustomFieldGroup With {.Name = "Marriage", .Fields = New List(Of CustomField) From {_Field("Groom", 2), _Field("Bride", 1)}}
        Assert.Empty(_service.SaveCustomFieldGroup(group, True))
        ' A group name that differs only in case is refused.
        Assert.NotEmpty(_service.SaveCustomFieldGroup(New CustomFieldGroup With {.Name = "marriage"}, True))
        Dim saved = _service.GetCustomFieldsGroupList().Single(Function(g) g.Name = "Marriage")
        Assert.Equal({"Bride", "Groom"}, saved.Fields.Select(Function(f) f.Name))
        Dim bride = saved.Fields(0)
        Assert.Empty(_receipts.SaveFeeInput(New FeeInput With {.Code = "B", .Name = "Brides", .CustomFieldId = bride.CustomFieldId}, True))
        ' The field used by a fee input cannot be deleted, and the problem is reported on
        ' CustomFieldId.
        Assert.Equal("CustomFieldId", _service.CanDeleteCustomField(bride.CustomFieldId).Single().PropertyName)
        Assert.Empty(_service.CanDeleteCustomField(saved.Fields(1).CustomFieldId))
        saved.Fields.RemoveAt(1)
        ' Saving with a field dropped from the list succeeds.
        Assert.Empty(_service.SaveCustomFieldGroup(saved, True))
        saved.Fields.Clear()
        ' A group with no fields is refused.
        Assert.NotEmpty(_service.SaveCustomFieldGroup(saved, True))
        _service.DeleteCustomFieldGroup(saved)
        Assert.Empty(_service.GetCustomFieldsGroupList())
        ' Deleting the group keeps the fee input but clears its link to the field.
        Assert.Null(_receipts.GetFeeInputs().Single(Function(f) f.Code = "B").CustomFieldId)
        Dim problems = _service.ValidateCustomField(_Field("bride", 2), New List(Of String) From {"Bride"}, New List(Of Integer) From {2})
        ' "bride" clashes with "Bride" regardless of case, and sort order 2 is already taken, so
        ' the problems come back in the order Name, then SortOrder.
        Assert.Equal({"Name", "SortOrder"}, problems.Select(Function(p) p.PropertyName))
        Assert.Equal(5, _service.GetFieldDataTypes(True).Count)
    End Sub
End Class
