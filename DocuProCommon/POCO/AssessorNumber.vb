Namespace POCO
    Public Class AssessorNumber
        Public Property AssessorNumberId As Integer
        Public Property DocumentId As Integer
        ''' <summary>
        ''' Number is a string, keyed by AssessorNumberId and linked to a document by DocumentId.
        ''' </summary>
        Public Property Number As String
    End Class
End Namespace
