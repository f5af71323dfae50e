Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' A VIN, the return code from checking it, and the check date, which may be Nothing.
    ''' </summary>
    Public Class VINtelligenceVINValidationInfo
        Public Property VIN As String
        Public Property ReturnCode As VINTelligenceReturnCodes
        Public Property CheckedDate As DateTime?
    End Class
End Namespace
