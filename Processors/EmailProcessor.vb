Imports System.Net.Mail

''' <summary>
''' Checks on email addresses.
''' </summary>
Public Class EmailProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Public Methods "
    ''' <summary>True when any address is blank or is not a plain address such as name@example.com.</summary>
    Public Function AreAnyEmailAddressesInvalid(emailAddresses As List(Of String)) As Boolean
        Return emailAddresses.Any(Function(address) Not _IsValidAddress(address))
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _IsValidAddress(address As String) As Boolean
        Dim parsed As MailAddress = Nothing
        If String.IsNullOrWhiteSpace(address) OrElse Not MailAddress.TryCreate(address.Trim(), parsed) Then Return False
        ' MailAddress also takes "Name <a@b>" and hosts without a dot; an address here is the bare form.
        Return parsed.Address = address.Trim() AndAlso parsed.Host.Contains("."c)
    End Function
#End Region
End Class
