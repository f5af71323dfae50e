Imports DocuProCommon.Entities

Namespace Arguments
    Public Class SaveInstrumentArgs
        ''' <summary>
        ''' Wraps a whole InstrumentEntity, including its InstrumentGroups list, as one argument.
        ''' </summary>
        Public Property Instrument As InstrumentEntity
    End Class
End Namespace
