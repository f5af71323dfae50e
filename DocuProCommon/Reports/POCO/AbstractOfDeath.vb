Namespace Reports.POCO
    ''' <summary>
    ''' One death record for the abstract report; the date of death and the age are nullable, and
    ''' the remaining text fields may be Nothing.
    ''' </summary>
    Public Class AbstractOfDeath
        Public Property DocumentNumber As String
        Public Property DecedentName As String
        Public Property DateOfDeath As Date?
        Public Property PlaceOfDeath As String
        Public Property Age As Integer?
        Public Property Sex As String
        Public Property MaritalStatus As String
        Public Property SpouseName As String
        Public Property CauseOfDeath As String
    End Class
End Namespace
