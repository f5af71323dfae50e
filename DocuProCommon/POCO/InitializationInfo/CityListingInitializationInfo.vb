Namespace POCO.InitializationInfo
    Public Class CityListingInitializationInfo
        ''' <summary>
        ''' Cities is Nothing until a list is assigned.
        ''' </summary>
        Public Property Cities As List(Of CityEditItem)
    End Class
End Namespace
