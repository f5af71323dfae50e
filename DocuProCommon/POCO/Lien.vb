Namespace POCO
    Public Class Lien
        Public Property LienId As Integer
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        Public Property LienHolder As String
        Public Property LienAmount As Decimal
        Public Property DocumentId As Integer
        Public Property ReleaseDocumentId As Integer?
        Public Property ReleaseDate As DateTime?
    End Class
End Namespace
