Imports System.IO

''' <summary>
''' The Act! side of the company sync, on an Act! database of the stand-in with two companies: the
''' service's logon from settings, the created-since lookup the incremental push uses, and the
''' contact the web app asks for.
''' </summary>
<Collection("ZenneRo settings")>
Public Class ActTests

    <Fact>
    Public Sub AContactIsCreatedForItsCompanyInTheActDatabase()
        Dim database As String = Path.Combine(Path.GetTempPath(), "areaD-" & Guid.NewGuid().ToString("N") & ".pad")
        File.WriteAllText(database, String.Empty)
        TestSettings.NewSettings(Path.GetTempPath(), New Dictionary(Of String, String) From {
            {"LoginFromApplicationSettings", "True"}, {"ActUserName", "service"}, {"ActPassword", ""}, {"ActDatabasePath", database}})
        Dim company As New ZenneRo.Company()
        company.SetId(0)
        Globals.CurrentCompany = company

        ActSessionManager.LogOnFromSettings()
        For Each name As String In {"Northwind", "Contoso"}
            Dim c = ActSessionManager.Session.Companies.CreateCompany()
            c.Name = name
            c.Update()
        Next
        Assert.Equal(2, ActSessionManager.FindCompaniesCreatedSince(60).Count)
        ActSessionManager.LogOff()

        CompanySyncWorker.CreateContact(New WebappMessageProcessing.CreateContactMessage With {
            .actCompanyName = "Northwind", .firstName = "Ada", .surname = "Lovelace", .emailAddress = "ada@example.invalid"})

        ActSessionManager.LogOnFromSettings()
        Dim northwind = ActSessionManager.Session.Companies.GetCompanies(Nothing, Nothing).Single(Function(c) c.Name = "Northwind")
        Dim contact = Assert.Single(ActSessionManager.GetCompanyContacts(northwind))
        Assert.Equal("Ada Lovelace", contact.FullName)
        Assert.Empty(ActSessionManager.Session.Companies.GetCompanies(Nothing, Nothing).Single(Function(c) c.Name = "Contoso").GetContacts(Nothing))
        ActSessionManager.LogOff()
    End Sub

End Class
