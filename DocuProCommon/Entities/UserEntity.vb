Namespace Entities
    Public Class UserEntity
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property FullName As String
        ''' <summary>Hash of the password, as UtilitiesProcessor.Hash writes it.</summary>
        Public Property PasswordHash As String
        ''' <summary>
        ''' Active, TrackPrints and IsPublicPrintingUser have no initializer, so they default to
        ''' False, unlike the Active flags elsewhere that start True.
        ''' </summary>
        Public Property Active As Boolean
        Public Property TrackPrints As Boolean
        Public Property IsPublicPrintingUser As Boolean
    End Class
End Namespace
