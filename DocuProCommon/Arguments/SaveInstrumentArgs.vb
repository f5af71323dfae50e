Imports DocuProCommon.Entities

Namespace Arguments
    Public Class SaveInstrumentArgs
        Public Property Instrument As InstrumentEntity
        Public Property InstrumentGroupIds As List(Of Integer)
    End Class
End Namespace
