Imports DocuProCommon.Enums

Namespace Criteria
    Public Class DocumentCheckoutCriteria
        ''' <summary>
        ''' Typed Integer, so the EventItemTypes.Document value is stored as its underlying number.
        ''' </summary>
        Public Property ItemType As Integer = EventItemTypes.Document
    End Class
End Namespace
