Imports DocuProCommon.POCO

Namespace Entities
    Public Class CityEntity
        Public Property CityId As Integer
        Public Property Name As String
        ''' <summary>
        ''' Created empty with each city, so it is never Nothing on a new instance.
        ''' </summary>
        Public Property Subdivisions As New List(Of SubdivisionEditItem)
    End Class
End Namespace
