' Exposes the legal-description operations (subdivisions, cities, township/range/section entries,
' document legals and their sort order) as one service object that forwards each call to a single
' LegalsProcessor. The processor is not built in the constructor: both constructors only register
' a factory with Lazy, and the first member that reads _legalsProcessor.Value creates it. Every
' later call shares that same instance. Which processor constructor runs depends on the connection
' string captured at construction. Most members pass arguments and results through unchanged,
' while the initialization-info methods assemble several processor results into one object.
Imports DocuProCommon
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.Entities
Imports Processors
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.Function_Classes
Imports DocuProCommon.Arguments
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Core
Imports DocuProCommon.POCO.TitleSearch

Public Class LegalsService


#Region " Variables and Constructors"
    ''' <summary>
    ''' Holds the deferred processor and is assigned only by _InitializeProcessors, so every
    ''' constructor must call that method before any public member runs, or Value would be read from
    ''' Nothing.
    ''' </summary>
    Private _legalsProcessor As Lazy(Of LegalsProcessor)
    ''' <summary>
    ''' Stays String.Empty when the parameterless constructor is used, which routes
    ''' _LoadLegalsProcessor to the processor's default constructor; being ReadOnly, it can only be
    ''' set in a constructor, before the Lazy factory can ever read it.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New()
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New(connectionString As String)
        ' A null, empty or whitespace-only string is accepted here and later treated the same as
        ' having no connection string.
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Sub _InitializeProcessors()
        ' A Lazy created with only a factory uses the thread-safe ExecutionAndPublication mode, so
        ' concurrent first calls build one processor; if the factory throws, that exception is
        ' cached and rethrown on later Value reads.
        _legalsProcessor = _
            New Lazy(Of LegalsProcessor)(Function() _LoadLegalsProcessor)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Function _LoadLegalsProcessor() As LegalsProcessor
        ' Whitespace counts as empty: a value of three spaces selects the parameterless
        ' LegalsProcessor, while any other text is handed to the processor without validation.
        If String.IsNullOrWhiteSpace(_connectionString) = True Then
            Return New LegalsProcessor
        Else
            Return New LegalsProcessor(_connectionString)
        End If
    End Function
#End Region
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub CreateTRSLookupFromData()
        _legalsProcessor.Value.CreateTRSLookupFromData()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function DeleteSubdivision(subdivisionID As Integer) As List(Of Core.ValidationItem)
        Return _legalsProcessor.Value.DeleteSubdivision(subdivisionID)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function DeleteCity(cityEditItem As POCO.CityEditItem) As List(Of Core.ValidationItem)
        Return _legalsProcessor.Value.DeleteCity(cityEditItem)
    End Function
    ''' <summary>
    ''' The formatted township, range and section strings and the ignoreValidation flag go to the
    ''' processor as given, and the returned ValidationItem list comes from the processor, not from
    ''' this service.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function DeleteTRS(trsId As Integer, formattedTownship As String, formattedRange As String, formattedSection As String, ignoreValidation As Boolean) As List(Of Core.ValidationItem)
        Return _legalsProcessor.Value.DeleteTRS(trsId, formattedTownship, formattedRange, formattedSection, ignoreValidation)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetCityEntities(includeSubdivisions As Boolean) As List(Of Entities.CityEntity)
        Return _legalsProcessor.Value.GetCityEntities(includeSubdivisions)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetSurveyNamesForDropDown() As List(Of String)
        Return _legalsProcessor.Value.GetSurveyNamesForDropDown()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetDocumentLegals(documentId As Int64) As List(Of POCO.Legal)
        Return _legalsProcessor.Value.GetDocumentLegals(documentId)
    End Function
    ''' <summary>
    ''' Both ends of the document id range are forwarded without checking that the start is not
    ''' above the end, and the Integer result is whatever the processor returns.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function CorrectLegalSorts(startingDocumentId As Int64, endingDocumentId As Int64) As Integer
        Return _legalsProcessor.Value.CorrectLegalSorts(startingDocumentId, endingDocumentId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetCityId(cityName As String) As Integer
        Return _legalsProcessor.Value.GetCityId(cityName)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetCityListingInitializatinInfo() As CityListingInitializationInfo
        ' Only the city grid items are filled in; no other property of
        ' CityListingInitializationInfo is set here.
        Dim cityListingInitializationInfo As New CityListingInitializationInfo()
        cityListingInitializationInfo.Cities = _legalsProcessor.Value.GetCityGridItems()
        Return cityListingInitializationInfo
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetSubdivisionCount() As Integer
        Return _legalsProcessor.Value.GetSubdivisionCount()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetSubdivisionId(subdivisionName As String) As Integer
        Return _legalsProcessor.Value.GetSubdivisionId(subdivisionName)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetSubdivisionGridItems(cityId As Integer?) As List(Of SubdivisionEditItem)
        Return _legalsProcessor.Value.GetSubdivisionGridItems(cityId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetSubdivisionListingInitializationInfo() As InitializationInfo.SubdivisionListingInitializationInfo
        Dim subdivisionListingInitializationInfo As New InitializationInfo.SubdivisionListingInitializationInfo()
        ' Nothing is passed as the nullable city id, so this listing makes the same processor call
        ' as GetSubdivisionGridItems but without a city value.
        subdivisionListingInitializationInfo.Subdivisions = _legalsProcessor.Value.GetSubdivisionGridItems(Nothing)
        Return subdivisionListingInitializationInfo
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Function GetTRSInitializationInfo(criteria As TRSCriteria) As TRSManagementInitializationInfo
        Dim trsManagementInitializationInfo As New TRSManagementInitializationInfo()
        ' The flag is forced to False on the criteria before the grid query, so GetTRSGridItems
        ' always sees it off and the flag copied into the result matches what the query used,
        ' whatever the caller sent.
        criteria.UseSectionTownshipRangeOrder = False
        trsManagementInitializationInfo.UseSectionTownshipRangeOrder = criteria.UseSectionTownshipRangeOrder
        trsManagementInitializationInfo.GridItems = _legalsProcessor.Value.GetTRSGridItems(criteria)
        ' The township list is narrowed by the range filter and the range list by the township
        ' filter, so each dropdown is filtered by the other one's current value; True asks for an
        ' initial blank entry in both.
        trsManagementInitializationInfo.TownshipsList = _legalsProcessor.Value.GetTownshipsForDropdown(True, criteria.RangeFilter)
        trsManagementInitializationInfo.RangeList = _legalsProcessor.Value.GetRangesForDropdown(True, criteria.TownshipFilter)
        Return trsManagementInitializationInfo
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetTownshipsForDropdown(includeInitialBlankEntry As Boolean, rangeFilter As String) As List(Of StandardComboBoxItem)
        Return _legalsProcessor.Value.GetTownshipsForDropdown(includeInitialBlankEntry, rangeFilter)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetTRSGridItems(criteria As TRSCriteria) As List(Of TRSGridItem)
        Return _legalsProcessor.Value.GetTRSGridItems(criteria)
    End Function
    ''' <summary>
    ''' Sort-string rewriting is done entirely in the processor; this method and
    ''' ReturnTRSGridSectionSort only forward the initial sort string and return the processor's
    ''' result.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function ReturnTRSGridTownshipOrRangeSort(initialSortString As String) As String
        Return _legalsProcessor.Value.ReturnTRSGridTownshipOrRangeSort(initialSortString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function ReturnTRSGridSectionSort(initialSortString As String) As String
        Return _legalsProcessor.Value.ReturnTRSGridSectionSort(initialSortString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub LogSubdivisionNameChange(subdivisionChangeArgs As SubdivisionNameChangeArgs)
        _legalsProcessor.Value.LogSubdivisionNameChange(subdivisionChangeArgs)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function ReturnTRSGridFraction(initialValue As String) As String
        Return _legalsProcessor.Value.ReturnTRSGridFraction(initialValue)
    End Function
    ''' <summary>
    ''' The userID and workstation are forwarded along with the city and the ignoreValidation flag,
    ''' and the processor's validation list is returned unchanged.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function SaveCity(cityEditItem As CityEditItem, ignoreValidation As Boolean, userID As Integer, workstation As String) As List(Of Core.ValidationItem)
        Return _legalsProcessor.Value.SaveCity(cityEditItem, ignoreValidation, userID, workstation)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function SaveSubdivision(subdivisionEditItem As SubdivisionEditItem, ignoreValidation As Boolean) As List(Of Core.ValidationItem)
        Return _legalsProcessor.Value.SaveSubdivision(subdivisionEditItem, ignoreValidation)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub SaveTRS(townshipRangeSectionEntity As TownshipRangeSectionEntity)
        _legalsProcessor.Value.SaveTRS(townshipRangeSectionEntity)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub TruncateSubdivisionsTable()
        _legalsProcessor.Value.TruncateSubdivisionsTable()
    End Sub
    ''' <summary>
    ''' Despite sharing a prefix with TruncateSubdivisionsTable, this method returns a string that
    ''' the processor derives from notes, and the service itself touches no table.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function TruncateNotes(notes As String) As String
        Return _legalsProcessor.Value.TruncateNotes(notes)
    End Function

End Class
