' Thin wrapper that forwards a document-id lookup to a BusinessRegistrationProcessor. The
' processor is created lazily on the first call and then reused. It uses the parameterless
' constructor unless a non-blank connection string was given.
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports Processors

Public Class BusinessRegistrationService

#Region " Fields "

	Private _businessRegistrationProcessor As Lazy(Of BusinessRegistrationProcessor)

	Private ReadOnly _connectionString As String = String.Empty

#End Region

#Region " Constructors "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub New()
		_InitializeProcessors()
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Public Sub New(ByVal connectionString As String)
		_connectionString = connectionString
		_InitializeProcessors()
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Sub _InitializeProcessors()
		' The lambda defers the blank-string check in the loader until the first read of Value,
		' and Lazy makes that construction happen once per service instance.
		_businessRegistrationProcessor = New Lazy(Of BusinessRegistrationProcessor)(Function() _LoadBusinessRegistrationProcessor())
	End Sub

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingEverything)>
	Private Function _LoadBusinessRegistrationProcessor() As BusinessRegistrationProcessor
		If String.IsNullOrWhiteSpace(_connectionString) Then
			Return New BusinessRegistrationProcessor
		Else
			Return New BusinessRegistrationProcessor(_connectionString)
		End If
	End Function

#End Region

#Region " Business Registration "

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MissingTest)>
	Public Function GetBusinessRegistrationIdByDocumentId(documentId As Integer) As Integer

		' The integer comes straight from the processor; what it returns for a document without a
		' registration is decided there.
		Return _businessRegistrationProcessor.Value.GetBusinessRegistrationIdByDocumentId(documentId)

	End Function

#End Region

End Class
