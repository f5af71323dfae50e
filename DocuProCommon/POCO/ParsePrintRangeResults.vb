Namespace POCO
    Public Class ParsePrintRangeResults
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so pages can be added straight away.
        ''' </summary>
        Public Property PagesToPrint As New List(Of Integer)
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String
    End Class
End Namespace
