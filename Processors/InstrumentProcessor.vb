' Class header only: the instruments area's file replaces this one.
Partial Public Class InstrumentProcessor
    Inherits ProcessorBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class
