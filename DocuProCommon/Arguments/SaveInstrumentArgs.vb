Imports DocuProCommon.Entities

Namespace Arguments
    Public Class SaveInstrumentArgs
        Public Property Instrument As InstrumentEntity
        ''' <summary>The instrument's groups after the save; Nothing leaves them.</summary>
        Public Property InstrumentGroupIds As List(Of Integer)
    End Class
End Namespace
