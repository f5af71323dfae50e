Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore

Partial Public Class AccountProcessor
    ''' <summary>What each document paid into each revenue account, from its receipt items.</summary>
    Public Function GetRevenueAccountBreakdownsByDocumentId(documentIds As List(Of Integer)) As List(Of RevenueAccountBreakdown)
        Dim ids As Integer() = documentIds.ToArray()
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of RevenueAccountBreakdown)($"
SELECT ri.document_id, a.account_id, a.name AS account_name, sum(ri.amount) AS amount FROM receipt_items ri JOIN accounts a USING (account_id)
WHERE a.is_revenue AND ri.document_id = ANY({ids}) GROUP BY ri.document_id, a.account_id ORDER BY ri.document_id, a.name").ToList()
        End Using
    End Function
End Class
