Namespace Criteria
    Public Class LegalsCriteria
        ''' <summary>
        ''' Created empty with each instance, so it is never Nothing unless reassigned.
        ''' </summary>
        Public Property DocumentIdFilter As New List(Of Integer)
    End Class
End Namespace
