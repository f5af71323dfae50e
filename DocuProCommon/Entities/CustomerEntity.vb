Namespace Entities
    Public Class CustomerEntity
        Public Property CustomerId As Integer
        Public Property Name As String
        Public Property SelectionName As String
        Public Property StateId As Integer?
        Public Property Email As String
        Public Property PasswordHash As String
        ''' <summary>
        ''' Both default ids are nullable, so a customer can have neither.
        ''' </summary>
        Public Property DefaultSourceId As Integer?
        Public Property DefaultReturnMethodId As Integer?
        Public Property IsPrepaid As Boolean
        ''' <summary>
        ''' Defaults to True, so a newly built customer is active unless set otherwise.
        ''' </summary>
        Public Property Active As Boolean = True
    End Class
End Namespace
