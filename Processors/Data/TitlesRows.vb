' Stored rows of the titles area that no service passes.
Namespace Data
    ''' <summary>
    ''' Keyed by convention on TitleId. No relationship to BrandCode is mapped, so BrandCodeId is a
    ''' plain nullable column.
    ''' </summary>
    Public Class Title
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        Public Property TitleType As String
        Public Property Vin As String
        Public Property MakeCode As String
        Public Property Body As String
        Public Property BrandCodeId As Integer?
        Public Property IssueDate As DateTime?
        Public Property VinReturnCode As Integer
        Public Property VinCheckedDate As DateTime?
    End Class

    ''' <summary>
    ''' Keyed by convention on BrandCodeId.
    ''' </summary>
    Public Class BrandCode
        Public Property BrandCodeId As Integer
        Public Property Code As String
        Public Property Description As String
    End Class
End Namespace
