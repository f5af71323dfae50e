Namespace Entities
    Public Class EPackageRejectionEntity
        Public Property EPackageRejectionId As Integer
        Public Property EPackageId As Integer
        Public Property ERejectionReasonId As Integer
        Public Property RejectedByUserId As Integer
        ''' <summary>
        ''' A non-nullable DateTime, so it holds DateTime.MinValue until set; all ids here are plain
        ''' Integers.
        ''' </summary>
        Public Property RejectionDate As DateTime
    End Class
End Namespace
