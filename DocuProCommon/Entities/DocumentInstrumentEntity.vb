Namespace Entities
    Public Class DocumentInstrumentEntity
        Public Property DocumentInstrumentId As Integer
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property IsPrimary As Boolean
        Public Property SortOrder As Integer
        ''' <summary>Filled only when asked for; not stored with the row.</summary>
        Public Property Instrument As InstrumentEntity
    End Class
End Namespace
