Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Partial Public Class ExportProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Grantor Grantee "
    ' One row per grantor and grantee, in document and party order; names last name first ("SMITH, JOHN A").
    Public Function GetDataForGrantorGranteeCSVExport(documentIds As List(Of Int32)) As List(Of GrantorGranteeExport)
        ' A null list becomes an empty array, so the query returns no rows instead of failing.
        Dim ids As Integer() = If(documentIds, New List(Of Integer)).ToArray()
        ' The enum values are captured as integers so they go into the SQL as parameters.
        Dim grantor As Integer = PartyTypes.Grantor
        Dim grantee As Integer = PartyTypes.Grantee
        Using context = CreateContext()
            ' Each interpolated value becomes a parameter, not literal text. The nullif calls drop
            ' empty name parts, so a party with only a last name gives "SMITH" with no trailing
            ' comma. The instrument is the primary one, else the lowest sort_order, else ''. Rows
            ' are grouped by the numeric party_type value.
            Return context.Database.SqlQuery(Of GrantorGranteeExport)($"
                SELECT d.document_number, d.record_date, d.book, d.page,
                       concat_ws(', ', nullif(p.last_name, ''), nullif(concat_ws(' ', nullif(p.first_name, ''), nullif(p.middle_name, '')), '')) AS name,
                       CASE p.party_type WHEN {grantor} THEN 'Grantor' ELSE 'Grantee' END AS party_type,
                       coalesce((SELECT i.name FROM document_instruments di JOIN instruments i ON i.instrument_id = di.instrument_id
                                 WHERE di.document_id = d.document_id ORDER BY di.is_primary DESC, di.sort_order LIMIT 1), '') AS instrument
                FROM parties p JOIN documents d ON d.document_id = p.document_id
                WHERE d.document_id = ANY({ids}) AND p.party_type IN ({grantor}, {grantee})
                ORDER BY d.document_number, p.party_type, p.sort_order, p.party_id").ToList()
        End Using
    End Function
#End Region
End Class
