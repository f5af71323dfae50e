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
    ''' <summary>The registration the document filed; 0 when none.</summary>
    Public Function GetBusinessRegistrationIdByDocumentId(documentId As Integer) As Integer
        Using context = CreateContext()
            ' FirstOrDefault over the projected Integer yields 0 when no registration names the
            ' document. With several matches, the one returned follows the database's row order,
            ' because nothing sorts the query.
            Return context.BusinessRegistrations.Where(Function(b) b.DocumentId = documentId).Select(Function(b) b.BusinessRegistrationId).FirstOrDefault()
        End Using
    End Function
End Class
