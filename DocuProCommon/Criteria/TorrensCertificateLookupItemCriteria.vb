Namespace Criteria
    Public Class TorrensCertificateLookupItemCriteria
        Public Property IncludeBlankEntry As Boolean
        ''' <summary>
        ''' Starts as String.Empty and goes with IncludeBlankEntry, which defaults to False.
        ''' </summary>
        Public Property InitialEntryText As String = String.Empty
    End Class
End Namespace
