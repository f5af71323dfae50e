Namespace Arguments
    ''' <summary>
    ''' Three values passed together: an existing profile id, a new name and a workstation name.
    ''' </summary>
    Public Class CopyExportProfileArgs
        Public Property ProfileId As Integer
        Public Property NewProfileName As String
        Public Property WorkstationName As String
    End Class
End Namespace
