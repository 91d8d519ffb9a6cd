''' <summary>
''' The store behind Globals.PrimaryStore (bulk invoicing sites, routes and collections). The bulk
''' invoicing commands make their own tables, so a new file only takes the current version.
''' </summary>
Friend NotInheritable Class ImportSetupTask
    Inherits DatabaseBase

    Friend Sub New(ByVal filename As String)
        MyBase.New(filename, False)
    End Sub

    Protected Overrides Sub CreateSchema()
        SchemaVersion = CStr(91)
    End Sub

    Protected Overrides Sub OnSchemaLoaded()
    End Sub

End Class
