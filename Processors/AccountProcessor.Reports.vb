Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore

Partial Public Class AccountProcessor
    ''' <summary>Per document, its receipt items' fees by their fee items' revenue accounts.</summary>
    Public Function GetRevenueAccountBreakdownsByDocumentId(documentIds As List(Of Integer)) As List(Of RevenueAccountBreakdown)
        Using context = CreateContext()
            ' Sums each receipt item fee by its document and by the revenue account (account_type
            ' 1) of its fee item. The interpolated list becomes one array parameter for ANY, so an
            ' empty list returns no rows. Rows come sorted by document, then by account name.
            Return context.Database.SqlQuery(Of RevenueAccountBreakdown)($"
SELECT ri.document_id, a.account_id, a.name AS account_name, sum(f.amount) AS amount
FROM receipt_item_fees f JOIN receipt_items ri USING (receipt_item_id) JOIN fee_items fi USING (fee_item_id) JOIN accounts a ON a.account_id = fi.account_id
WHERE a.account_type = 1 /* revenue */ AND ri.document_id = ANY({documentIds.ToArray()}) GROUP BY ri.document_id, a.account_id ORDER BY ri.document_id, a.name").ToList()
        End Using
    End Function
End Class
