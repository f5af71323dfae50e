Namespace POCO
    Public Class AutoRollInfo
        ''' <summary>
        ''' BookNumber and PageNumber are strings, while NextAvailablePage is an Integer.
        ''' </summary>
        Public Property BookNumber As String
        Public Property PageNumber As String
        Public Property NextAvailablePage As Integer
        Public Property RolledOver As Boolean
    End Class
End Namespace
