Namespace POCO.InitializationInfo
    Public Class SubdivisionListingInitializationInfo
        ''' <summary>
        ''' This is Nothing until a list of SubdivisionEditItem is assigned.
        ''' </summary>
        Public Property Subdivisions As List(Of SubdivisionEditItem)
    End Class
End Namespace
