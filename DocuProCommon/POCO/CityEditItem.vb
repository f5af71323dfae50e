Namespace POCO
    Public Class CityEditItem
        Public Property CityId As Integer
        Public Property Name As String
        Public Property SubdivisionCount As Integer
    End Class
End Namespace
