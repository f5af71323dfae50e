Namespace Entities
    Public Class InstrumentEntity
        Public Property InstrumentId As Integer
        Public Property Name As String
    End Class
End Namespace
