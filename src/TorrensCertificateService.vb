' Exposes Torrens certificate operations by forwarding each call to one
' TorrensCertificateProcessor kept in a Lazy, which is built on the first call that reads Value
' and reused after that. The connection string given to the second constructor is used when it is
' not blank; otherwise the processor's parameterless constructor is chosen. The methods add a
' certificate, read the auto document indexing option, and look up certificate types, ids and
' internal types.
Imports Processors
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups
Imports System.Collections.Generic
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Entities
Imports System.ServiceModel


Public Class TorrensCertificateService

    Private _torrensCertificateProcessor As Lazy(Of TorrensCertificateProcessor)
    ''' <summary>
    ''' Set only by the second constructor and read once, by the factory, when Value is first used.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New()

        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New(ByVal connectionString As String)

        _connectionString = connectionString
        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Sub _InitializeProcessors()

        ' Storing the factory defers building the processor, so constructing this service never
        ' fails on processor setup.
        _torrensCertificateProcessor = New Lazy(Of TorrensCertificateProcessor)(Function() _LoadTorrensCertificateProcessor())

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadTorrensCertificateProcessor() As TorrensCertificateProcessor

        ' A Nothing, empty or whitespace-only string falls back to New
        ' TorrensCertificateProcessor().
        If String.IsNullOrWhiteSpace(_connectionString) = True Then

            Return New TorrensCertificateProcessor()

        End If

        Return New TorrensCertificateProcessor(_connectionString)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddTorrensCertificateEntity(certificateToAdd As TorrensCertificateEntity)

        _torrensCertificateProcessor.Value.AddTorrensCertificateEntity(certificateToAdd)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetAutoDocumentIndexingOption() As Boolean

        Return _torrensCertificateProcessor.Value.GetAutoDocumentIndexingOption()

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCertificateTypesForSelection(criteria As TorrensCertificateLookupItemCriteria) As List(Of StandardComboBoxItem)

        Return _torrensCertificateProcessor.Value.GetCertificateTypesForSelection(criteria)

    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCertificateID(certificateNumber As String) As Integer

        ' The number is passed as text and the Integer result is returned unchanged; the processor
        ' decides the result for a number with no match.
        Return _torrensCertificateProcessor.Value.GetCertificateID(certificateNumber)

    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes

        ' The processor's internal type is returned as is; this layer adds no mapping or default.
        Return _torrensCertificateProcessor.Value.GetCertificateInternalTypeForCertificateType(certificateTypeId)

    End Function

End Class
