''' <summary>Business registrations (assumed names) filed by a recorded document.</summary>
Partial Public Class BusinessRegistrationProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Business Registrations "
    ''' <summary>The registration the document filed; 0 when it filed none.</summary>
    Public Function GetBusinessRegistrationIdByDocumentId(documentId As Integer) As Integer
        Using context = CreateContext()
            Return context.BusinessRegistrations.Where(Function(b) b.DocumentId = documentId).OrderBy(Function(b) b.BusinessRegistrationId).
                Select(Function(b) b.BusinessRegistrationId).FirstOrDefault()
        End Using
    End Function
#End Region
End Class
