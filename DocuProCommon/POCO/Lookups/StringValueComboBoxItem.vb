Namespace POCO.Lookups
    ''' <summary>
    ''' A drop-down entry whose value is text.
    ''' </summary>
    Public Class StringValueComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(value As String, display As String)
            Me.Value = value
            Me.Display = display
        End Sub

        Public Property Value As String
        Public Property Display As String
    End Class
End Namespace
