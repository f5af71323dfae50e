Imports DocuProCommon.Enums

Namespace Reports.POCO
    ''' <summary>
    ''' One name in the index, with its party type, document number, record date and instruments.
    ''' </summary>
    Public Class IndexReportItem
        Public Property Name As String
        Public Property PartyType As PartyTypes
        Public Property DocumentNumber As String
        Public Property RecordDate As Date?
        Public Property Instruments As String
    End Class
End Namespace
