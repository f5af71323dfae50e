Namespace POCO
    ''' <summary>
    ''' A document together with its instrument names, grantor and grantee names, and images; every
    ''' list starts as Nothing.
    ''' </summary>
    Public Class DocumentExtract
        Public Property Document As Entities.DocumentEntity
        Public Property Instruments As List(Of String)
        Public Property Grantors As List(Of String)
        Public Property Grantees As List(Of String)
        Public Property Images As List(Of Entities.ImageEntity)
    End Class
End Namespace
