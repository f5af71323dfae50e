Imports DocuProCommon.Enums

Namespace Reports.POCO
    Public Class FeeAndReceptionReportParty
        Public Property DocumentId As Integer
        Public Property PartyType As PartyTypes
        Public Property IsPrimary As Boolean
        Public Property Name As String
        Public Property Address As String
    End Class
End Namespace
