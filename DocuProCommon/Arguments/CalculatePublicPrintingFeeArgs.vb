Namespace Arguments
    Public Class CalculatePublicPrintingFeeArgs
        Public Property Pages As Integer
        ''' <summary>
        ''' Defaults to 1, so callers that set only Pages ask for a single copy.
        ''' </summary>
        Public Property Copies As Integer = 1
    End Class
End Namespace
