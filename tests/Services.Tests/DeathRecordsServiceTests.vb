Imports System.Configuration
Imports Xunit

Public Class DeathRecordsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As DeathRecordsService

    Public Sub New(db As DatabaseFixture)
        ' The service has only New(), which reads the calling program's config: point it at the test database.
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.ConnectionStrings.ConnectionStrings.Remove("DeathRecordsTests")
        config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings("DeathRecordsTests", db.ConnectionString))
        config.AppSettings.Settings.Remove("ConnectionStringName")
        config.AppSettings.Settings.Add("ConnectionStringName", "DeathRecordsTests")
        config.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
        ConfigurationManager.RefreshSection("connectionStrings")
        _service = New DeathRecordsService()
    End Sub

    <Fact>
    Public Sub MaritalStatusTypes_AreTheReferenceRows()
        Dim statuses = _service.GetMaritalStatusTypes()
        Assert.Equal({"Never Married", "Married", "Widowed", "Divorced", "Unknown"}, statuses.Select(Function(s) s.Display))
        Assert.Equal(3, statuses.Single(Function(s) s.Display = "Widowed").Value)
    End Sub
End Class
