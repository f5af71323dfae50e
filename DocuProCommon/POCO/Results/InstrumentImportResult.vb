Namespace POCO.Results
    Public Class InstrumentImportResult
        Public Property AddedInstruments As New List(Of String)
        ''' <summary>"Line n: why" for each refused line.</summary>
        Public Property RefusedInstruments As New List(Of String)
    End Class
End Namespace
