Namespace Entities
    ''' <summary>
    ''' One document row with its recording data, optional package fields and its list of
    ''' DocumentInstrumentEntity links.
    ''' </summary>
    Public Class DocumentEntity
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property DepartmentId As Integer
        Public Property RecordDate As Date?
        ''' <summary>
        ''' Book, Page and VolCert are typed as strings, not numbers.
        ''' </summary>
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
        Public Property NumberOfPages As Integer
        Public Property SourceId As Integer?
        Public Property ReturnMethodId As Integer?
        Public Property FileNumber As String
        Public Property ReturnToSelectionName As String
        Public Property Notes As String
        Public Property UccDescription As String
        Public Property ReleasedBy As String
        Public Property EPackageNumber As String
        ''' <summary>
        ''' EPackageSequence and EVendorId are nullable and can both be left unset.
        ''' </summary>
        Public Property EPackageSequence As Integer?
        Public Property EVendorId As Integer?
        Public Property Pt55SequenceNumber As String
        Public Property FlaggedForIDoc As Boolean
        Public Property LastModifiedDate As Date?
        ''' <summary>
        ''' Created empty with each document, so it is never Nothing on a new instance.
        ''' </summary>
        Public Property DocumentInstruments As New List(Of DocumentInstrumentEntity)
    End Class
End Namespace
