Namespace Criteria
    Public Class InstrumentGroupCriteria
    End Class
End Namespace
