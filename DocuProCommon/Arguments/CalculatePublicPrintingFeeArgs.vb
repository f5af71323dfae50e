Namespace Arguments
    ''' <summary>A public print job: the pages of one copy, and how many copies.</summary>
    Public Class CalculatePublicPrintingFeeArgs
        Public Property Pages As Integer
        Public Property Copies As Integer = 1
    End Class
End Namespace
