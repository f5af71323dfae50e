Namespace Criteria
    Public Class GetDocumentImagesCriteria
        ''' <summary>
        ''' Not initialized, so Nothing until a caller assigns a list.
        ''' </summary>
        Public Property DocumentIds As List(Of Integer)
        Public Property IncludePrivateImages As Boolean
    End Class
End Namespace
