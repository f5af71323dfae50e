Namespace Criteria
    Public Class TorrensCertificateLookupItemCriteria
        Public Property IncludeBlankEntry As Boolean
        Public Property InitialEntryText As String = String.Empty
        Public Property IncludeInactive As Boolean
    End Class
End Namespace
