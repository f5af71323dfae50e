Namespace POCO
    ''' <summary>An eRecording vendor that sends packages to the office, known by its code.</summary>
    Public Class EVendor
        Public Property EVendorId As Integer
        Public Property Code As String
        Public Property Name As String
    End Class
End Namespace
