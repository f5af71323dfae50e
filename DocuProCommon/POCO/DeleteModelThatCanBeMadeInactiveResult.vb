Namespace POCO
    Public Class DeleteModelThatCanBeMadeInactiveResult
        ''' <summary>
        ''' Two separate flags plus a Message; both flags start False.
        ''' </summary>
        Public Property Deleted As Boolean
        Public Property MadeInactive As Boolean
        Public Property Message As String
    End Class
End Namespace
