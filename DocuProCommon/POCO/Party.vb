Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>A grantor or grantee of a document; a business has only a last name.</summary>
    Public Class Party
        Public Property PartyId As Integer
        Public Property DocumentId As Integer
        Public Property PartyType As PartyTypes
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property IsPrimary As Boolean
        Public Property SortOrder As Integer
        Public Property Address As String
        ''' <summary>Not stored: "JOHN A SMITH", or transposed "SMITH, JOHN A".</summary>
        Public Property Name As String
    End Class
End Namespace
