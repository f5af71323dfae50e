Namespace POCO
    Public Class Lien
        Public Property LienId As Integer
        Public Property TitleId As Integer
        Public Property LienHolder As String
        Public Property LienAmount As Decimal
        Public Property DocumentId As Integer
        ''' <summary>
        ''' ReleaseDocumentId may be Nothing, while DocumentId is a non-nullable Integer and
        ''' LienAmount is a Decimal.
        ''' </summary>
        Public Property ReleaseDocumentId As Integer?
    End Class
End Namespace
