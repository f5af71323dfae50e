Imports DocuProCommon.POCO
Imports Xunit

Public Class FieldOptionServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As FieldOptionService

    Public Sub New(db As DatabaseFixture)
        _service = New FieldOptionService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub FieldOptions_SavedPerFormAndField()
        ' Two options belong to form 4; the form 5 option must not appear below.
        _service.SaveFieldOptions(New List(Of FieldOption) From {
            New FieldOption With {.FormId = 4, .FieldName = "Grantor", .IsRequired = True},
            New FieldOption With {.FormId = 4, .FieldName = "Book", .IsVisible = False},
            New FieldOption With {.FormId = 5, .FieldName = "Grantor"}})
        ' The second save names only Grantor; Book stays, and Grantor takes on the new default
        ' while IsRequired becomes False.
        _service.SaveFieldOptions(New List(Of FieldOption) From {New FieldOption With {.FormId = 4, .FieldName = "Grantor", .DefaultValue = "X"}})
        Dim options = _service.GetFieldOptions(4)
        ' Options come back sorted by field name.
        Assert.Equal({"Book", "Grantor"}, options.Select(Function(o) o.FieldName))
        Assert.Equal((False, False, "X"), (options(0).IsVisible, options(1).IsRequired, options(1).DefaultValue))
    End Sub
End Class
