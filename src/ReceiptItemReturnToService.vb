Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Processors

''' <summary>
''' Business object layer service for receipt tracking item return-to operations.
''' </summary>
Public Class ReceiptItemReturnToService
    ''' <summary>
    ''' The lazy loaded receipt item return-to processor.
    ''' </summary>
    Private _receiptItemReturnToProcessor As Lazy(Of ReceiptItemReturnToProcessor)

    ''' <summary>
    ''' The database connection string.
    ''' </summary>
    Private ReadOnly _connectionString As String

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ReceiptItemReturnToService"/> class.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        ' _connectionString has no initializer, so it stays Nothing here and the processor
        ' uses its parameterless constructor.
        _InitializeProcessors()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ReceiptItemReturnToService"/> class.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        ' Must be assigned in a constructor because the field is ReadOnly; the lazy factory
        ' reads it only on first use.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

#End Region ' Constructors

#Region "Helper Functions"

    ''' <summary>
    ''' Initializes the processors.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' The processor is created once, on the first call to any public method, and reused
        ' after that. A factory exception is cached and rethrown on later calls.
        _receiptItemReturnToProcessor = New Lazy(Of ReceiptItemReturnToProcessor)(Function()
                                                            Return _LoadReceiptItemReturnToProcessor()
                                                        End Function)
    End Sub

    ''' <summary>
    ''' Loads the receipt item return to processor.
    ''' </summary>
    ''' <returns>An instance of <see cref="ReceiptItemReturnToProcessor"/>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadReceiptItemReturnToProcessor() As ReceiptItemReturnToProcessor
        ' Covers both Nothing from the parameterless constructor and an empty or whitespace
        ' value passed in.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New ReceiptItemReturnToProcessor()
        End If
        Return New ReceiptItemReturnToProcessor(_connectionString)
    End Function

#End Region ' Helper Functions

    ''' <summary>
    ''' Adds a receipt item return-to.
    ''' </summary>
    ''' <param name="returnEntity">The return-to.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Function AddReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity) As Integer
        ' Passes the entity through unchecked, so a null entity reaches the processor as is.
        ' The Integer result is the processor's return value unchanged.
        Return _receiptItemReturnToProcessor.Value.AddReceiptItemReturnTo(returnEntity)
    End Function

    ''' <summary>
    ''' Gets the receipt item return to by the receipt item Id.
    ''' </summary>
    ''' <param name="receiptItemId">The receipt item ID.</param>
    ''' <returns>An instance of <see cref="ReceiptItemReturnToEntity"/>.</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Function GetByReceiptItemId(receiptItemId As Integer) As ReceiptItemReturnToEntity
        ' No check is made on receiptItemId here; how an unknown ID is handled is left to the
        ' processor.
        Return _receiptItemReturnToProcessor.Value.GetByReceiptItemId(receiptItemId)
    End Function

    ''' <summary>
    ''' Updates a receipt item return-to.
    ''' </summary>
    ''' <param name="returnEntity">The return-to.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Sub UpdateReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity)
        _receiptItemReturnToProcessor.Value.UpdateReceiptItemReturnTo(returnEntity)
    End Sub

    ''' <summary>
    ''' Deletes a receipt item return-to.
    ''' </summary>
    ''' <param name="receiptItemId">The receipt item ID.</param>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoData)>
    Public Sub DeleteReceiptItemReturnTo(receiptItemId As Integer)
        ' The row is chosen by receipt item ID, the same key GetByReceiptItemId uses, not by
        ' an ID of its own.
        _receiptItemReturnToProcessor.Value.DeleteReceiptItemReturnTo(receiptItemId)
    End Sub
End Class
