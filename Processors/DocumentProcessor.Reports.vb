Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class DocumentProcessor
    ''' <summary>The office's word for a book (option book_label), "Book" when unset; the same for pages and volume/certificate.</summary>
    Public Function GetBookLabel() As String
        Return _Label("book_label", "Book")
    End Function

    Public Function GetPageLabel() As String
        Return _Label("page_label", "Page")
    End Function

    Public Function GetVolCertLabel() As String
        Return _Label("volcert_label", "Vol/Cert")
    End Function

    Public Function GetBookTypeComboBoxItems(criteria As BookTypeCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT book_type_id AS value, name AS display FROM book_types ORDER BY name").ToList()
        End Using
    End Function

    Private Function _Label(optionKey As String, fallback As String) As String
        Dim value As String = New UtilitiesProcessor(ConnectionString).GetGlobalOption(optionKey)
        Return If(value = "", fallback, value)
    End Function
End Class
