Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

''' <summary>
''' Field options: for each field of a form, whether it is shown, whether it must be filled, and
''' its default value.
''' </summary>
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
            Return context.FieldOptions.AsNoTracking().Where(Function(f) f.FormId = formID).OrderBy(Function(f) f.FieldName).ToList()
        End Using
    End Function

    ''' <summary>Stores each option over the one saved for the same field of the same form, or as a new one.</summary>
    Public Sub SaveFieldOptions(options As List(Of FieldOption))
        Using context = CreateContext()
            For Each item In options
                Dim formId As Integer = item.FormId
                Dim fieldName As String = item.FieldName
                Dim row = context.FieldOptions.FirstOrDefault(Function(f) f.FormId = formId AndAlso f.FieldName = fieldName)
                If row Is Nothing Then
                    row = New FieldOption With {.FormId = formId, .FieldName = fieldName}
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
