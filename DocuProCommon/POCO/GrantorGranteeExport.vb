Namespace POCO
    Public Class GrantorGranteeExport
        Public Property DocumentNumber As String
        Public Property RecordDate As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property Instrument As String
        ''' <summary>
        ''' PartyType is a String rather than the PartyTypes enum, so any text fits; RecordDate may
        ''' be Nothing.
        ''' </summary>
        Public Property PartyType As String
        Public Property Name As String
    End Class
End Namespace
