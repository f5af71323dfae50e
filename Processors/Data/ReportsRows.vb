Imports DocuProCommon.Enums

Namespace Data
    ''' <summary>A report layout; a sub-definition points at its parent.</summary>
    Public Class ReportDefinition
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property ReportType As ReportTypes
        Public Property LayoutData As String
        Public Property ParentReportDefinitionId As Integer?
    End Class

    Public Class MaritalStatusType
        Public Property MaritalStatusTypeId As Integer
        Public Property Name As String
    End Class

    ''' <summary>A party's stored address, read for the fee and reception report.</summary>
    Public Class PartyAddressRow
        Public Property PartyId As Integer
        Public Property Address As String
    End Class

    Public Class IndexPartyRow
        Public Property DocumentId As Integer
        Public Property PartyType As Integer
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property DocumentNumber As String
        Public Property RecordedDate As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property Instruments As String
    End Class

    Public Class ReceiptHeaderRow
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptDate As Date?
        Public Property CustomerName As String
        Public Property UserName As String
    End Class

    ''' <summary>One receipt item paid into a revenue account, with its document's pages and instruments.</summary>
    Public Class RevenueItemRow
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property DocumentId As Integer?
        Public Property Pages As Integer
        Public Property Instruments As Integer
    End Class

    Public Class CountRow
        Public Property Total As Integer
    End Class

    Public Class NullableIdRow
        Public Property Id As Integer?
    End Class
End Namespace
