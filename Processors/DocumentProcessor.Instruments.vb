Imports Microsoft.EntityFrameworkCore
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups

Partial Public Class DocumentProcessor
    ''' <summary>What the office calls a book (the book_label option); "Book" when unset.</summary>
    Public Function GetBookLabel() As String
        Dim label As String = New UtilitiesProcessor(ConnectionString).GetGlobalOption("book_label")
        Return If(label = "", "Book", label)
    End Function

    Public Function GetBookTypeComboBoxItems(criteria As BookTypeCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT book_type_id AS value, name AS display FROM book_types ORDER BY name").ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, "")))
            Return items
        End Using
    End Function
End Class
