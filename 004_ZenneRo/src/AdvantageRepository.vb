''' <summary>
''' Globals.Importer: the shared event log database (EventLogData.db in the common folder, the name
''' CompanyServiceLoader.MoveDataSources gives it). Opened only when notifications are on, and only
''' if the file is already there.
''' </summary>
Friend NotInheritable Class AdvantageRepository
    Inherits DatabaseBase

    Friend Sub New()
        MyBase.New("EventLogData.db", JsonSettings.programDataPath, True)
    End Sub

    Protected Overrides Sub CreateSchema()
    End Sub

    Protected Overrides Sub OnSchemaLoaded()
    End Sub

End Class
