Namespace POCO
    Public Class SubdivisionEditItem
        Public Property SubdivisionId As Integer
        Public Property CityId As Integer?
        Public Property Name As String
        ''' <summary>Not stored: the city's name, for the grid.</summary>
        Public Property CityName As String
    End Class
End Namespace
