''' <summary>
''' Shared state for the whole process. Each field is Nothing or False until something assigns it.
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

    Private oMut As Boolean

    Private Function getMut() As Boolean
        Return oMut
    End Function

    Private Sub setMut(ByVal pMut As Boolean)
        oMut = pMut
    End Sub

    ''' <summary>
    ''' This reports only the flag set through SetInitialized. It does not check whether the fields
    ''' above have been assigned.
    ''' </summary>
    Friend Function IsInitialized() As Boolean
        Return getMut()
    End Function

    Friend Sub SetInitialized(pMut As Boolean)
        Call setMut(pMut)
    End Sub

End Module
