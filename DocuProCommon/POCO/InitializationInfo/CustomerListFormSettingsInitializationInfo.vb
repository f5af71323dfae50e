Namespace POCO.InitializationInfo
    Public Class CustomerListFormSettingsInitializationInfo
        ''' <summary>
        ''' Form size and position as integers; each is 0 when not assigned.
        ''' </summary>
        Public Property FormSizeHeight As Integer
        Public Property FormSizeWidth As Integer
        Public Property FormLocationXCoordinate As Integer
        Public Property FormLocationYCoordinate As Integer
    End Class
End Namespace
