Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>The VIN check result stored on a title.</summary>
    Public Class VINtelligenceVINValidationInfo
        Public Property TitleId As Integer
        Public Property VIN As String
        Public Property ReturnCode As VINTelligenceReturnCodes
        Public Property CheckedDate As DateTime?

        Public ReadOnly Property IsValid As Boolean
            Get
                Return ReturnCode = VINTelligenceReturnCodes.Valid
            End Get
        End Property
    End Class
End Namespace
