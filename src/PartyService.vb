' Provides party data for documents (parties, their marriage race entries, all stored names and
' sort correction) through a service that forwards each call to one PartyProcessor. The processor
' is created on the first Value read of the Lazy field and then reused, and the connection string
' captured at construction decides which PartyProcessor constructor runs. No member here validates
' or transforms its arguments or results.
Imports DocuProCommon.Entities
Imports Processors
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Public Class PartyService

#Region " Variables and Constructors "
    Private _partyProcessor As Lazy(Of PartyProcessor)
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New()
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Sub _InitializeProcessors()
        _partyProcessor = _
            New Lazy(Of PartyProcessor)(Function() _LoadPartyProcessor)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Function _LoadPartyProcessor() As PartyProcessor
        ' A blank or whitespace connection string, such as the String.Empty left by the
        ' parameterless constructor, selects the default PartyProcessor.
        If String.IsNullOrWhiteSpace(_connectionString) = True Then
            Return New PartyProcessor
        Else
            Return New PartyProcessor(_connectionString)
        End If
    End Function
#End Region
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPartiesByDocumentId(criteria As PartyCriteria) As List(Of Party)
        Return _partyProcessor.Value.GetPartiesByDocumentId(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetRaceEntitiesForParty(partyId As Integer) As List(Of MarriagePartyRacesEntity)
        Return _partyProcessor.Value.GetRaceEntitiesForParty(partyId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetRacesForParty(partyId As Integer) As List(Of Integer)
        Return _partyProcessor.Value.GetRacesForParty(partyId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub SaveRaces(partyId As Integer, races As List(Of MarriagePartyRacesEntity))
        ' The partyId and races are passed separately, so the list is forwarded without any check
        ' here that its entries match partyId.
        _partyProcessor.Value.SaveRaces(partyId, races)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function CorrectPartySorts(startingDocumentId As Int64, endingDocumentId As Int64) As Integer
        Return _partyProcessor.Value.CorrectPartySorts(startingDocumentId, endingDocumentId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetAllNames() As List(Of String)
        Return _partyProcessor.Value.GetAllNames()
    End Function
End Class
