Namespace Criteria
    Public Class ReturnMethodCriteria
        ''' <summary>
        ''' Nullable, so it can be left unset; AdditionalFirstItemText has no default.
        ''' </summary>
        Public Property SourceId As Integer?
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
