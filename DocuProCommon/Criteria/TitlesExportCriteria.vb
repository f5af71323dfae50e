Namespace Criteria
    Public Class TitlesExportCriteria
        Public Property FromDate As DateTime?
        Public Property ToDate As DateTime?
        ''' <summary>
        ''' No default, so it is Nothing unless the caller sets one.
        ''' </summary>
        Public Property Delimiter As String
    End Class
End Namespace
