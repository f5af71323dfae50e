Namespace POCO.InitializationInfo
    Public Class DocumentFormInitializationInfo
        ''' <summary>
        ''' All three are nullable, so Nothing leaves a pane width or the thumbnail state
        ''' unspecified.
        ''' </summary>
        Public Property ImagePaneWidth As Integer?
        Public Property IndexPaneWidth As Integer?
        Public Property ThumbnailViewOpened As Boolean?
    End Class
End Namespace
