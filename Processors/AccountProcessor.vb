' Class header only: the owning area's file replaces this one.
Partial Public Class AccountProcessor
    Inherits ProcessorBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class
