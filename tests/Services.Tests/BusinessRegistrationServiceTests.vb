Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class BusinessRegistrationServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture

    Public Sub New(db As DatabaseFixture)
        _db = db
    End Sub

    <Fact>
    Public Sub RegistrationId_ByItsDocument_ZeroWhenNone()
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO business_registrations (business_name, document_id) VALUES ('Elm Bakery', 31), ('Elm Deli', 32)")
        End Using
        Dim service As New BusinessRegistrationService(_db.ConnectionString)
        Assert.Equal(2, service.GetBusinessRegistrationIdByDocumentId(32))
        Assert.Equal(0, service.GetBusinessRegistrationIdByDocumentId(33))
    End Sub
End Class
