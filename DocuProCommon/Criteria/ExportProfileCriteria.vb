Namespace Criteria
    Public Class ExportProfileCriteria
        Public Property WorkstationName As String
        Public Property IncludeAdditionalItemFirst As Boolean
        ''' <summary>
        ''' No default, so it is Nothing unless set; it goes with IncludeAdditionalItemFirst.
        ''' </summary>
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
