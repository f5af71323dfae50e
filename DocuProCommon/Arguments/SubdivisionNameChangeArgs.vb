Namespace Arguments
    ''' <summary>
    ''' Carries both the old and the new name with the subdivision id, plus a user id and
    ''' workstation.
    ''' </summary>
    Public Class SubdivisionNameChangeArgs
        Public Property SubdivisionId As Integer
        Public Property OldName As String
        Public Property NewName As String
        Public Property UserId As Integer
        Public Property Workstation As String
    End Class
End Namespace
