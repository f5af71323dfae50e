Namespace POCO.InitializationInfo
    Public Class TitleMakesListFormSettingsInitializationInfo
        ''' <summary>
        ''' The same four integers as the customer list settings; each is 0 when not assigned.
        ''' </summary>
        Public Property FormSizeHeight As Integer
        Public Property FormSizeWidth As Integer
        Public Property FormLocationXCoordinate As Integer
        Public Property FormLocationYCoordinate As Integer
    End Class
End Namespace
