Namespace Reports.POCO
    ''' <summary>
    ''' A business registration with its owner and address; DocumentId and ExpirationDate are
    ''' nullable, so either may be absent.
    ''' </summary>
    Public Class BusinessRegistrationReportItem
        Public Property BusinessRegistrationId As Integer
        Public Property DocumentId As Integer?
        Public Property BusinessName As String
        Public Property OwnerName As String
        Public Property Address As String
        Public Property ExpirationDate As Date?
    End Class
End Namespace
