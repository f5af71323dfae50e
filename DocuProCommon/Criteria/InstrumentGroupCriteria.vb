Namespace Criteria
    Public Class InstrumentGroupCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        ''' <summary>
        ''' No default value, so it is Nothing unless a caller sets it.
        ''' </summary>
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
