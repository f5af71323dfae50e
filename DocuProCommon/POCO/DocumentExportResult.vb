Namespace POCO
    Public Class DocumentExportResult
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        ''' <summary>
        ''' RecordDate may be Nothing, and Book and Page are strings.
        ''' </summary>
        Public Property RecordDate As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property Instrument As String
        ''' <summary>
        ''' NumberOfPages and ImageCount are separate counts, so they can differ.
        ''' </summary>
        Public Property NumberOfPages As Integer
        Public Property ImageCount As Integer
    End Class
End Namespace
