Namespace POCO.Lookups
    ''' <summary>
    ''' A drop-down entry: a numeric value and the text shown for it.
    ''' </summary>
    Public Class StandardComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(value As Integer, display As String)
            Me.Value = value
            Me.Display = display
        End Sub

        Public Property Value As Integer
        Public Property Display As String
    End Class
End Namespace
