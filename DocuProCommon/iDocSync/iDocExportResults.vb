Namespace iDocSync
    Public Class iDocExportResults
        ''' <summary>
        ''' Starts True, with Messages starting empty, so a run reports success unless something
        ''' sets this to False.
        ''' </summary>
        Public Property Success As Boolean = True
        Public Property Messages As New List(Of String)
        Public Property DocumentCount As Integer
        Public Property PartyCount As Integer
        Public Property LegalCount As Integer
        Public Property ImageCount As Integer
    End Class
End Namespace
