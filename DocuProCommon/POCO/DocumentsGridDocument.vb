Namespace POCO
    Public Class DocumentsGridDocument
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        ''' <summary>
        ''' RecordDate is a String here, unlike the nullable Date fields on the other document
        ''' types, so it sorts and compares as text.
        ''' </summary>
        Public Property RecordDate As String
        Public Property Instrument As String
        Public Property Book As String
        Public Property Page As String
        Public Property NumberOfPages As Integer
    End Class
End Namespace
