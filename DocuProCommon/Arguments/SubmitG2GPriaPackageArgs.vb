Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace Arguments
    Public Class SubmitG2GPriaPackageArgs
        Public Property SubmissionFolder As String
        Public Property ArchiveFolder As String
        Public Property ResponseFolder As String
        ''' <summary>
        ''' The caller supplies the WCF endpoint address and channel binding here, alongside the
        ''' three folder paths.
        ''' </summary>
        Public Property EndpointAddress As EndpointAddress
        Public Property Binding As Binding
    End Class
End Namespace
