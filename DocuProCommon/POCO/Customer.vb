Imports DocuProCommon.Entities

Namespace POCO
    Public Class Customer
        Inherits CustomerEntity

        ''' <summary>
        ''' GroupIds starts as an empty list, so ids can be added without assigning a list first.
        ''' </summary>
        Public Property GroupIds As New List(Of Integer)
        Public Property Password As String
    End Class
End Namespace
