''' <summary>
''' Class header only, so that other areas' members compile here; the owner's file replaces it.
''' </summary>
Partial Public Class DocumentProcessor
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
