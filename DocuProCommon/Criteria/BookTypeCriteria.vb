Namespace Criteria
    Public Class BookTypeCriteria
    End Class
End Namespace
