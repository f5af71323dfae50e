Namespace POCO
    ''' <summary>
    ''' A vendor with a numeric id plus code and name strings.
    ''' </summary>
    Public Class EVendor
        Public Property EVendorId As Integer
        Public Property Code As String
        Public Property Name As String
    End Class
End Namespace
