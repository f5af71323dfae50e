Namespace Criteria
    Public Class AssessorNumberCriteria
        ''' <summary>
        ''' A plain Integer, so an unset criteria carries zero, not Nothing.
        ''' </summary>
        Public Property DocumentId As Integer
    End Class
End Namespace
