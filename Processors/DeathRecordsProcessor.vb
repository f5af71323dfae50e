Imports DocuProCommon.POCO.Lookups

Partial Public Class DeathRecordsProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
    ''' <summary>
    ''' Ordered by id, not by name. The projection runs in the database, and the context from
    ''' CreateContext is disposed when the list is returned.
    ''' </summary>
    Public Function GetMaritalStatusTypes() As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.MaritalStatusTypes.OrderBy(Function(m) m.MaritalStatusTypeId).Select(Function(m) New StandardComboBoxItem With {.Value = m.MaritalStatusTypeId, .Display = m.Name}).ToList()
        End Using
    End Function
End Class
