''' <summary>Departments: the users and departments area's file replaces this header at merge.</summary>
Partial Public Class DepartmentProcessor
    Inherits ProcessorBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
End Class
