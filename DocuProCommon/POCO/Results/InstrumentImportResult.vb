Namespace POCO.Results
    ''' <summary>
    ''' Both lists start empty and hold instrument strings, one list per outcome.
    ''' </summary>
    Public Class InstrumentImportResult
        Public Property AddedInstruments As New List(Of String)
        Public Property RefusedInstruments As New List(Of String)
    End Class
End Namespace
