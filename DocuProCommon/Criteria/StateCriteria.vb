Namespace Criteria
    Public Class StateCriteria
        ''' <summary>
        ''' Either the nullable id or the abbreviation can be left unset.
        ''' </summary>
        Public Property StateId As Integer?
        Public Property StateAbbreviation As String
    End Class
End Namespace
