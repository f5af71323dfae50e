Namespace Entities
    Public Class InstrumentEntity
        Public Property InstrumentId As Integer
        Public Property Name As String
        Public Property Active As Boolean
    End Class
End Namespace
