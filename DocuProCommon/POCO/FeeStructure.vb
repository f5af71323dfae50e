Namespace POCO
    Public Class FeeStructure
        Public Property FeeStructureId As Integer
        Public Property Name As String
    End Class
End Namespace
