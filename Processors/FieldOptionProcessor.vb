Imports DocuProCommon.POCO

''' <summary>Field options: for each field of a form, whether it is shown or required, and its default.</summary>
Partial Public Class FieldOptionProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Public Methods "
    Public Function GetFieldOptions(formID As Integer) As List(Of FieldOption)
        Using context = CreateContext()
            Return context.FieldOptions.Where(Function(f) f.FormId = formID).OrderBy(Function(f) f.FieldName).ToList()
        End Using
    End Function

    ' Each option replaces the one saved for the same field of the same form.
    Public Sub SaveFieldOptions(options As List(Of FieldOption))
        Using context = CreateContext()
            For Each item In options
                Dim row = context.FieldOptions.FirstOrDefault(Function(f) f.FormId = item.FormId AndAlso f.FieldName = item.FieldName)
                If row Is Nothing Then
                    row = New FieldOption With {.FormId = item.FormId, .FieldName = item.FieldName}
                    context.FieldOptions.Add(row)
                End If
                row.IsRequired = item.IsRequired
                row.IsVisible = item.IsVisible
                row.DefaultValue = item.DefaultValue
            Next
            context.SaveChanges()
        End Using
    End Sub
#End Region
End Class
