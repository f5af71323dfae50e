Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class BusinessRegistrationServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As BusinessRegistrationService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New BusinessRegistrationService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub RegistrationId_ByItsDocument_ZeroWhenNone()
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO business_registrations (business_name, document_id) VALUES ('Elm Bakery', 31), ('Elm Bakery II', 32)")
        End Using
        Assert.Equal(2, _service.GetBusinessRegistrationIdByDocumentId(32))
        Assert.Equal(0, _service.GetBusinessRegistrationIdByDocumentId(33))
    End Sub
End Class
