Namespace Entities
    Public Class ZipCodeEntity
        ''' <summary>
        ''' The code is a String, so leading zeros are kept; State is text, not a StateId.
        ''' </summary>
        Public Property ZipCode As String
        Public Property City As String
        Public Property State As String
        Public Property County As String
    End Class
End Namespace
