Namespace Entities
    Public Class MarriageRaceEntity
        Public Property MarriageRaceId As Integer
        Public Property Description As String
        ''' <summary>
        ''' Nullable, so a race can have no export value; Active defaults to False.
        ''' </summary>
        Public Property ExportValue As Integer?
        Public Property Active As Boolean
    End Class
End Namespace
