' Exposes item checkout operations (status query, check out, check in, listing and deletion) by
' forwarding each call unchanged to one CheckoutProcessor. The processor is not built when the
' service is constructed; a Lazy wrapper builds it on the first public call. The connection string
' given at construction decides which processor constructor that first call runs. Every public
' method reads _checkoutProcessor.Value, so any of them can be the one that triggers creation.
Imports System.ServiceModel
Imports DocuProCommon.POCO
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

Public Class CheckoutService

    ''' <summary>
    ''' Assigned by _InitializeProcessors, which each constructor calls, so it is never Nothing once
    ''' construction finishes; the processor itself exists only after the first Value read.
    ''' </summary>
    Private _checkoutProcessor As Lazy(Of CheckoutProcessor)
    ''' <summary>
    ''' Stays empty for the parameterless constructor; any blank value leads _LoadCheckoutProcessor
    ''' to the processor's default constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

#Region "Constructors"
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


#Region "Properties"

#End Region

#Region "Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Sub _InitializeProcessors()
        _checkoutProcessor = New Lazy(Of CheckoutProcessor)(Function() _LoadCheckoutProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorsAreTestedWithDifferentParameters)>
    Private Function _LoadCheckoutProcessor() As CheckoutProcessor
        ' Nothing, "" and whitespace-only strings such as "  " all take this branch, so New("  ")
        ' behaves exactly like New().
        If String.IsNullOrWhiteSpace(_connectionString) Then Return New CheckoutProcessor()
        Return New CheckoutProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function IsCheckedOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As DocuProCommon.POCO.CheckoutResponse
        Return _checkoutProcessor.Value.IsCheckedOut(itemId, itemType, userId, workstation, applicationId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub CheckIn(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        _checkoutProcessor.Value.CheckIn(itemId, itemType, userId, workstation, applicationId)
    End Sub

    ''' <summary>
    ''' Forwards only the item identity, with no user, workstation or application; what a check-in
    ''' without those values does is left entirely to the processor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub CheckIn(itemId As Integer, itemType As Integer)
        _checkoutProcessor.Value.CheckIn(itemId, itemType)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Function GetCheckouts() As List(Of DocuProCommon.POCO.CheckOutItem)
        Return _checkoutProcessor.Value.GetCheckouts()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub CheckOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        _checkoutProcessor.Value.CheckOut(itemId, itemType, userId, workstation, applicationId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceLayerMethods_BusinessLayerHandlesTests)>
    Public Sub DeleteCheckout(checkoutId As Int32)
        _checkoutProcessor.Value.DeleteCheckout(checkoutId)
    End Sub

#End Region

End Class
