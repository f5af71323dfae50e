Namespace Criteria
    Public Class LienCriteria
        ''' <summary>
        ''' Both ids are nullable; IncludeReleased defaults to False.
        ''' </summary>
        Public Property TitleId As Integer?
        Public Property DocumentId As Integer?
        Public Property IncludeReleased As Boolean
    End Class
End Namespace
