' Header only: the receipts area owns this class.
Partial Public Class AccountProcessor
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
