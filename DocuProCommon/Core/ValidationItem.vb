Namespace Core
    ''' <summary>
    ''' One problem found while validating an item: the field it concerns and what is wrong.
    ''' </summary>
    Public Class ValidationItem
        Public Sub New()
        End Sub

        Public Sub New(propertyName As String, message As String)
            Me.PropertyName = propertyName
            Me.Message = message
        End Sub

        Public Property PropertyName As String
        Public Property Message As String
    End Class
End Namespace
