Imports DocuProCommon.POCO

Namespace Reports.POCO
    ''' <summary>
    ''' Everything the fee and reception report draws on, each list starting empty: document rows,
    ''' revenue account breakdowns, grantors and grantees with separate primary lists, legals, and
    ''' related documents in both directions.
    ''' </summary>
    Public Class FeeAndReceptionReportData
        Public Property Documents As New List(Of FeeAndReceptionReportIntermediateItem)
        Public Property RevenueAccountsBreakdown As New List(Of RevenueAccountBreakdown)
        Public Property Grantors As New List(Of Party)
        Public Property Grantees As New List(Of Party)
        Public Property PrimaryGrantors As New List(Of Party)
        Public Property PrimaryGrantees As New List(Of Party)
        Public Property Legals As New List(Of Legal)
        Public Property RelatedToDocuments As New List(Of RelatedDocumentReportItem)
        Public Property RelatedFromDocuments As New List(Of RelatedDocumentReportItem)
    End Class
End Namespace
