Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.iDocSync
Imports Processors

''' <summary>
''' Forwards historical index work to HistoricalIndexProcessor. UtilitiesProcessor only supplies the
''' resource path for the file operations.
''' </summary>
Public Class HistoricalIndexService

    ''' <summary>
    ''' Serves every public method here, including the delete and file-name ones, so it is created
    ''' on whichever call comes first.
    ''' </summary>
    Private _historicalIndexProcessor As Lazy(Of HistoricalIndexProcessor)
    ''' <summary>
    ''' Only the delete and file-name methods touch this, so other calls never create it.
    ''' </summary>
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    ''' <summary>
    ''' Shared by both factories, so the two processors are always built with the same connection
    ''' choice.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructor"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub
#End Region

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        _historicalIndexProcessor = New Lazy(Of HistoricalIndexProcessor)(Function() _LoadHistoricalIndexProcessor())
        ' In the delete and file-name methods the utilities processor is read first, so a failure
        ' building it stops the call before the index processor is touched.
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadHistoricalIndexProcessor() As HistoricalIndexProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New HistoricalIndexProcessor()
        ' Reached for any string with a non-whitespace character, which is handed over without
        ' trimming.
        Return New HistoricalIndexProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        ' Same blank-string rule as the index processor factory, so a service built with "  "
        ' gives both processors their parameterless constructors.
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New UtilitiesProcessor()
        Return New UtilitiesProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        ' args is forwarded without any check here, unlike exportPath in
        ' ExportHistoricalIndexInformation.
        _historicalIndexProcessor.Value.ExportHistoricalIndex(args)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        ' The path is checked before the lazy processor is first used, so a rejected path does not
        ' create the processor.
        Argument.IsNotNullOrWhiteSpace(exportPath, "Export Path")
        Return _historicalIndexProcessor.Value.ExportHistoricalIndexInformation(exportPath)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetParentId(historicalIndexId As Int32) As Int32?
        ' The Int32? result may be Nothing, which callers have to test before using it as an id.
        Return _historicalIndexProcessor.Value.GetParentId(historicalIndexId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub SaveListing(ByRef listingEntity As HistoricalIndexListingEntity)
        ' ByRef, so a reassignment made during the save reaches the caller's variable; SaveImage
        ' and DeleteImage pass their entities the same way.
        _historicalIndexProcessor.Value.SaveListing(listingEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub SaveImage(ByRef imageEntity As HistoricalIndexImageEntity)
        _historicalIndexProcessor.Value.SaveImage(imageEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub DeleteImage(ByRef imageEntity As HistoricalIndexImageEntity)
        ' resource_path is read on every call rather than cached, so a changed option applies to
        ' the next delete. Whatever value comes back is passed on unchecked.
        Dim resourcePath As String = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        ' If the option lookup throws, no delete is attempted, because the path is fetched before
        ' this call.
        _historicalIndexProcessor.Value.DeleteImage(imageEntity, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub DeleteListingImages(historicalIndexListingId As Int32)
        ' Same per-call lookup as DeleteImage. Removing a listing's images depends on this path
        ' being resolved first.
        Dim resourcePath As String = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        ' historicalIndexListingId is not validated here; zero or an unknown id goes straight to
        ' the processor together with the path.
        _historicalIndexProcessor.Value.DeleteListingImages(historicalIndexListingId, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Public Sub FixFileNames(historicalIndexListingId As Int32)
        ' File names are corrected relative to the resource path, so this lookup must come before
        ' the processor call.
        Dim resourcePath As String = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        ' As with the other path-based calls, a failed option lookup means this never reaches the
        ' processor.
        _historicalIndexProcessor.Value.FixFileNames(historicalIndexListingId, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetListingsCount() As Int32
        ' Each count is asked of the processor afresh; the service caches nothing between calls.
        Return _historicalIndexProcessor.Value.GetListingsCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetExportMax(exportHistoricalIndexArgs As ExportHistoricalIndexArgs) As Int32
        ' Takes the same argument type as ExportHistoricalIndex, so one args object can be used
        ' for both calls.
        Return _historicalIndexProcessor.Value.GetExportMax(exportHistoricalIndexArgs)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetImagesCount() As Int32
        ' Like GetListingsCount, this is a direct pass-through with no caching in the service.
        Return _historicalIndexProcessor.Value.GetImagesCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function IsNameUsed(parentID As Int32?, historicalIndexId As Int32, nameToCheck As String) As Boolean
        ' parentID may be Nothing and nameToCheck is not checked for blanks here; both are passed
        ' on as received.
        Return _historicalIndexProcessor.Value.IsNameUsed(parentID, historicalIndexId, nameToCheck)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub TruncateTables()
        ' Takes no arguments and has no check in the service, so every call goes straight to the
        ' processor.
        _historicalIndexProcessor.Value.TruncateTables()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub UpdateRemovedFlag(historicalIndexId As Int32, removed As Boolean)
        ' The Boolean is forwarded as given; setting the flag to its current value is left to the
        ' processor.
        _historicalIndexProcessor.Value.UpdateRemovedFlag(historicalIndexId, removed)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub UpdateRestrictedFlag(historicalIndexId As Int32, isPrivate As Boolean)
        ' Same pattern as UpdateRemovedFlag, with isPrivate passed through unchanged.
        _historicalIndexProcessor.Value.UpdateRestrictedFlag(historicalIndexId, isPrivate)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Int32, name As String)
        ' The service does not call IsNameUsed or check name for blanks before forwarding it.
        _historicalIndexProcessor.Value.UpdateHistoricalIndexItemName(historicalIndexId, name)
    End Sub

#End Region

End Class
