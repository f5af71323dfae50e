' Stored rows of the titles area that no service passes.
Namespace Data
    Public Class Title
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        Public Property TitleType As String
        Public Property Vin As String
        Public Property VehicleYear As Integer?
        Public Property MakeCode As String
        Public Property Model As String
        Public Property Body As String
        Public Property BrandCodeId As Integer?
        Public Property OwnerName As String
        Public Property IssueDate As DateTime?
        Public Property VinReturnCode As Integer
        Public Property VinCheckedDate As DateTime?
    End Class

    Public Class BrandCode
        Public Property BrandCodeId As Integer
        Public Property Code As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class TitleLienRecord
        Public Property TitleLienId As Integer
        Public Property TitleId As Integer
        Public Property LienHolder As String
        Public Property LienAmount As Decimal
        Public Property DocumentId As Integer
        Public Property ReleaseDocumentId As Integer?
        Public Property ReleaseDate As DateTime?
    End Class
End Namespace
