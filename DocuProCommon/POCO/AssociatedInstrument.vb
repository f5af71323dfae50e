Namespace POCO
    ' An instrument and the book type or custom field group it uses.
    Public Class AssociatedInstrument
        Public Property InstrumentId As Integer
        Public Property InstrumentName As String
        Public Property AssociatedId As Integer
    End Class
End Namespace
