Namespace POCO
    ''' <summary>
    ''' A city's id and name, the item type of CityListingInitializationInfo.Cities.
    ''' </summary>
    Public Class CityEditItem
        Public Property CityId As Integer
        Public Property Name As String
    End Class
End Namespace
