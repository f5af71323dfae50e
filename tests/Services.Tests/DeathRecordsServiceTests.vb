Imports System.Configuration
Imports Xunit

Public Class DeathRecordsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As DeathRecordsService

    Public Sub New(db As DatabaseFixture)
        ' The service has only New(), which reads the calling program's config: point that at the test database.
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.ConnectionStrings.ConnectionStrings.Remove("Tests")
        config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings("Tests", db.ConnectionString))
        config.AppSettings.Settings.Remove("ConnectionStringName")
        config.AppSettings.Settings.Add("ConnectionStringName", "Tests")
        config.Save()
        ConfigurationManager.RefreshSection("appSettings")
        ConfigurationManager.RefreshSection("connectionStrings")
        _service = New DeathRecordsService()
    End Sub

    <Fact>
    Public Sub MaritalStatusTypes_AreTheReferenceRows()
        Assert.Equal({"Never Married", "Married", "Widowed", "Divorced", "Unknown"}, _service.GetMaritalStatusTypes().Select(Function(s) s.Display))
    End Sub
End Class
