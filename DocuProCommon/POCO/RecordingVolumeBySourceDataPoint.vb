Namespace POCO
    ''' <summary>
    ''' One chart point: the number of documents from a named source.
    ''' </summary>
    Public Class RecordingVolumeBySourceDataPoint
        Public Property SourceName As String
        Public Property DocumentCount As Integer
    End Class
End Namespace
