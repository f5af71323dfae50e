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
        ''' <summary>The same text as Display, under the name that some services read.</summary>
        Public ReadOnly Property DisplayText As String
            Get
                Return Display
            End Get
        End Property
    End Class
End Namespace
