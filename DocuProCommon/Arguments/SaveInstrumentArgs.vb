Imports DocuProCommon.Entities

Namespace Arguments
    Public Class SaveInstrumentArgs
        Public Property Instrument As InstrumentEntity
        ''' <summary>The groups the instrument belongs to after the save; Nothing leaves them as they are.</summary>
        Public Property InstrumentGroupIds As List(Of Integer)
    End Class
End Namespace
