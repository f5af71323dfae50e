Imports DocuProCommon.Criteria
Imports Services

''' <summary>
''' Uses the library as a caller would: every service is made with its parameterless constructor,
''' so the connection string comes from App.config. The database must exist (createdb).
''' </summary>
Module Program
    Sub Main()
        Dim utilities As New UtilitiesService()
        utilities.PerformDatabaseMigrations()
        Console.WriteLine($"Migrations run: {utilities.GetNumberOfMigrationsRan()}, pending: {utilities.GetPendingMigrationsCount()}")
        Console.WriteLine($"Server time: {utilities.GetServerDateAndTime():u}")
        utilities.SetOption(New OptionCriteria With {.OptionKey = "max_locate_docs", .OptionValue = "250"})
        Dim startPage = utilities.GetStartPageInitializationInfo(1)
        Console.WriteLine($"Start page: {startPage.MaxRecords} records, assessor label ""{startPage.AssessorLabel}""")
        Console.WriteLine($"Pages ""1-3, 7"" of 10: {String.Join(" ", utilities.InterpretPageRange("1-3, 7", 10))}")
        Console.WriteLine($"Licensed for eRecording: {utilities.IsLicensedFor("erecording", Environment.MachineName, "docupro_example")}")
        Console.WriteLine($"admin may view restricted documents: {New SecurityService().IsUserAuthorized("admin", "view_res")}")
    End Sub
End Module
