''' <summary>
''' Holds process-wide shared state: single instances of the service, database and logging objects,
''' the current company, a warnings list and a busy flag. All of them start as Nothing or False
''' until assigned from outside this module. An initialisation flag is reachable only through
''' IsInitialized and SetInitialized.
''' </summary>
Friend Module Globals

    Friend CurrentCompany As ZenneRo.Company = Nothing
    Friend Gateway As SchemaUpgradeScript = Nothing
    Friend UserSession As CreditControllerSetup = Nothing
    Friend Reporting As DatabaseUpgrade = Nothing
    Friend Database As SageDataCache2 = Nothing
    Friend Exporter As DatabaseSetup = Nothing
    Friend Importer As AdvantageRepository = Nothing
    Friend PrimaryStore As DatabaseBase = Nothing
    Friend SecondaryStore As DatabaseBase = Nothing
    Friend Logger As ServiceLogger = Nothing
    Friend Warnings As List(Of String) = Nothing
    Friend Busy As Boolean = False

    ''' <summary>
    ''' Read and written only through IsInitialized and SetInitialized; it starts False.
    ''' </summary>
    Private _initialized As Boolean

    Private Function readInitializedFlag() As Boolean
        Return _initialized
    End Function

    Private Sub writeInitializedFlag(ByVal value As Boolean)
        _initialized = value
    End Sub

    Friend Function IsInitialized() As Boolean
        Return readInitializedFlag()
    End Function

    Friend Sub SetInitialized(value As Boolean)
        Call writeInitializedFlag(value)
    End Sub

End Module
