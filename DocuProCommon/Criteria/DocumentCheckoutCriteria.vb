Imports DocuProCommon.Enums

Namespace Criteria
    Public Class DocumentCheckoutCriteria
        ''' <summary>The item type under which documents are checked out.</summary>
        Public Property ItemType As Integer = EventItemTypes.Document
    End Class
End Namespace
