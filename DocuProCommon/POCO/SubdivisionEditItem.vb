Namespace POCO
    ''' <summary>
    ''' A subdivision row for editing; CityId is nullable, so the subdivision may have no city.
    ''' </summary>
    Public Class SubdivisionEditItem
        Public Property SubdivisionId As Integer
        Public Property CityId As Integer?
        Public Property Name As String
        Public Property CityName As String
    End Class
End Namespace
