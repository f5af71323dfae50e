Imports DocuProCommon.Enums

Namespace Criteria
    Public Class DocumentCheckoutCriteria
        ''' <summary>The item type of a document's checkout.</summary>
        Public Property ItemType As Integer = EventItemTypes.Document
    End Class
End Namespace
