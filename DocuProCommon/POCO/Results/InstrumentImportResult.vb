Namespace POCO.Results
    Public Class InstrumentImportResult
        ''' <summary>The names of the instruments added.</summary>
        Public Property AddedInstruments As New List(Of String)
        ''' <summary>One entry per refused line: its number, and why.</summary>
        Public Property RefusedInstruments As New List(Of String)
    End Class
End Namespace
