''' <summary>
''' Document images: their records and their files.
''' </summary>
Partial Public Class ImageProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
End Class
