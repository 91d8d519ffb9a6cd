''' <summary>
''' Holds one company's configuration and moves it between the shared settings store and a list
''' indexed by company number. Each value lives in a private field with a read Function and a
''' same-named write Sub. LoadAll builds one instance per licensed company by reading keys made of a
''' base name plus the suffix from BuildKeySuffix. SaveAll writes the same keys back from a list
''' whose positions stand for company numbers. Both must pair each base name with the same property,
''' or values would move between fields across a save and load.
''' </summary>
Friend NotInheritable Class CompanySettings

    ''' <summary>
    ''' Plain backing fields; nothing checks their values on write, so any range rule is up to the
    ''' caller or the stored settings.
    ''' </summary>
    Private _index As Integer
    Private _label As String
    Private _enabled As Boolean
    Private _sequence As Integer
    Private _code As String
    Private _description As String
    Private _reference As String
    Private _category As String
    Private _currency As String
    Private _visible As Boolean
    Private _notes As String
    Private _prefix As String
    Private _suffix As String
    Private _region As String
    Private _locked As Boolean
    Private _title As String
    Private _owner As String
    Private _host As String
    Private _port As Integer

    ''' <summary>
    ''' Sets starting values: Index and Port start at -1, Notes and Title at empty strings, the
    ''' other strings at Nothing, the flags at False and Sequence at 0. LoadAll does not read
    ''' Sequence, Notes or Title, and SaveAll does not write them, so a loaded instance keeps these
    ''' values for them.
    ''' </summary>
    Public Sub New()
        Call Me.Index(-1)
        Call Me.Label(Nothing)
        Call Me.Enabled(False)
        Call Me.Sequence(0)
        Call Me.Code(Nothing)
        Call Me.Description(Nothing)
        Call Me.Reference(Nothing)
        Call Me.Category(Nothing)
        Call Me.Currency(Nothing)
        Call Me.Visible(False)
        Call Me.Notes(String.Empty)
        Call Me.Prefix(Nothing)
        Call Me.Suffix(Nothing)
        Call Me.Region(Nothing)
        Call Me.Locked(False)
        Call Me.Title(String.Empty)
        Call Me.Owner(Nothing)
        Call Me.Host(Nothing)
        Call Me.Port(-1)
    End Sub

    ''' <summary>
    ''' Overloaded with the Sub of the same name: calling Index without an argument reads and
    ''' calling it with one writes. Every pair below follows the same pattern.
    ''' </summary>
    Friend Function Index() As Integer
        Return _index
    End Function

    Friend Sub Index(ByVal pIndex As Integer)
        _index = pIndex
    End Sub

    Friend Function Label() As String
        Return _label
    End Function

    Friend Sub Label(ByVal pLabel As String)
        _label = pLabel
    End Sub

    Friend Function Enabled() As Boolean
        Return _enabled
    End Function

    Friend Sub Enabled(ByVal pEnabled As Boolean)
        _enabled = pEnabled
    End Sub

    Friend Function Sequence() As Integer
        Return _sequence
    End Function

    Friend Sub Sequence(ByVal pSequence As Integer)
        _sequence = pSequence
    End Sub

    Friend Function Code() As String
        Return _code
    End Function

    Friend Sub Code(ByVal pCode As String)
        _code = pCode
    End Sub

    Friend Function Description() As String
        Return _description
    End Function

    Friend Sub Description(ByVal pDescription As String)
        _description = pDescription
    End Sub

    Friend Function Reference() As String
        Return _reference
    End Function

    Friend Sub Reference(ByVal pReference As String)
        _reference = pReference
    End Sub

    Friend Function Category() As String
        Return _category
    End Function

    Friend Sub Category(ByVal pCategory As String)
        _category = pCategory
    End Sub

    Friend Function Currency() As String
        Return _currency
    End Function

    Friend Sub Currency(ByVal pCurrency As String)
        _currency = pCurrency
    End Sub

    Friend Function Visible() As Boolean
        Return _visible
    End Function

    Friend Sub Visible(ByVal pVisible As Boolean)
        _visible = pVisible
    End Sub

    Friend Function Notes() As String
        Return _notes
    End Function

    Friend Sub Notes(ByVal pNotes As String)
        _notes = pNotes
    End Sub

    Friend Function Prefix() As String
        Return _prefix
    End Function

    Friend Sub Prefix(ByVal pPrefix As String)
        _prefix = pPrefix
    End Sub

    Friend Function Suffix() As String
        Return _suffix
    End Function

    Friend Sub Suffix(ByVal pSuffix As String)
        _suffix = pSuffix
    End Sub

    Friend Function Region() As String
        Return _region
    End Function

    Friend Sub Region(ByVal pRegion As String)
        _region = pRegion
    End Sub

    Friend Function Locked() As Boolean
        Return _locked
    End Function

    Friend Sub Locked(ByVal pLocked As Boolean)
        _locked = pLocked
    End Sub

    Friend Function Title() As String
        Return _title
    End Function

    Friend Sub Title(ByVal pTitle As String)
        _title = pTitle
    End Sub

    Friend Function Owner() As String
        Return _owner
    End Function

    Friend Sub Owner(ByVal pOwner As String)
        _owner = pOwner
    End Sub

    Friend Function Host() As String
        Return _host
    End Function

    Friend Sub Host(ByVal pHost As String)
        _host = pHost
    End Sub

    Friend Function Port() As Integer
        Return _port
    End Function

    Friend Sub Port(ByVal pPort As Integer)
        _port = pPort
    End Sub

    ''' <summary>
    ''' Company 0 uses the bare key names. Company n adds the separator that SettingsBootstrap
    ''' registers the per-company keys with, and n. Zero or negative numbers give an empty suffix.
    ''' </summary>
    Friend Shared Function BuildKeySuffix(ByVal pCompanyNo As Integer) As String
        If pCompanyNo <= 0 Then
            BuildKeySuffix = String.Empty
        Else
            ' Appends the decimal company number to a separator fetched from StringTable, so
            ' company 3 gives that separator followed by "3".
            BuildKeySuffix = StringTable.GetString(-54312585) & pCompanyNo.ToString
        End If
    End Function

    Friend Shared Function LoadAll() As List(Of CompanySettings)

        Dim lCompanySettings As CompanySettings
        Dim lCompanySuffix As String

        '  Load the list of companies
        Dim lCompanies As New List(Of CompanySettings)
        ' Runs once per licensed company, from 0 to the licence count minus one; with a count of 3
        ' it loads companies 0, 1 and 2, and a count of 0 or less returns an empty list.
        For lCompanyNo As Integer = 0 To AdvantageCommonCode.Licencing.Licence.getLicence.companies - 1
            lCompanySuffix = BuildKeySuffix(lCompanyNo)
            If lCompanyNo = 0 Then
                lCompanySuffix = String.Empty
            End If
            ' A new instance per company keeps list entries independent, and its constructor
            ' defaults stay in place for fields not loaded below.
            lCompanySettings = New CompanySettings
            Call lCompanySettings.Index(lCompanyNo)
            ' Each key is a base name plus the company suffix, so company 0 reads the bare
            ' "Active" key and company 2 reads "Active" followed by the separator and 2.
            Call lCompanySettings.Enabled(AdvantageCommonCode.Settings.getBooleanValue("Active" & lCompanySuffix))
            Call lCompanySettings.Label(AdvantageCommonCode.Settings.getValue("Name" & lCompanySuffix))
            ' Base names for the remaining keys come from StringTable; SaveAll uses the same
            ' StringTable ids for the same properties.
            Call lCompanySettings.Code(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040746) & lCompanySuffix))
            Call lCompanySettings.Description(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040682) & lCompanySuffix))
            Call lCompanySettings.Reference(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54041108) & lCompanySuffix))
            Call lCompanySettings.Category(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54041152) & lCompanySuffix))
            Call lCompanySettings.Visible(AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54049333) & lCompanySuffix))
            Call lCompanySettings.Currency(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441276) & lCompanySuffix))
            Call lCompanySettings.Prefix(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441700) & lCompanySuffix))
            Call lCompanySettings.Suffix(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441602) & lCompanySuffix))
            Call lCompanySettings.Locked(AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54301120) & lCompanySuffix))
            Call lCompanySettings.Region(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54301001) & lCompanySuffix))
            Call lCompanySettings.Owner(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54301027) & lCompanySuffix))
            Call lCompanySettings.Host(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54301045) & lCompanySuffix))
            ' CInt converts the stored text to a number, so text that is not numeric raises an
            ' exception here and LoadAll returns no list.
            Call lCompanySettings.Port(CInt(AdvantageCommonCode.Settings.getValue("SageWebServerPort" & lCompanySuffix)))

            ' A stored port of -1 is replaced by 8250 plus the company number, giving each company
            ' its own port; company 2 gets 8252. SaveAll writes that number back, so the -1 is not
            ' kept after a save.
            If lCompanySettings.Port() = -1 Then
                lCompanySettings.Port(8250 + lCompanyNo)
            End If

            ' Entries are added in company order, so position n holds company n, which SaveAll
            ' depends on.
            lCompanies.Add(lCompanySettings)
        Next

        LoadAll = lCompanies
    End Function

    ''' <summary>
    ''' Each entry is written by its position in the list, not by its Index value. The list must
    ''' therefore be in company order, starting with company 0 at position 0.
    ''' </summary>
    Friend Shared Sub SaveAll(pCompanySettings As List(Of CompanySettings))
        Dim lCompanySuffix As String
        ' Writes one set of keys for each list position; companies past the end of the list keep
        ' whatever values are already stored.
        For lCompanyNo As Integer = 0 To pCompanySettings.Count - 1
            lCompanySuffix = BuildKeySuffix(lCompanyNo)
            If lCompanyNo = 0 Then
                lCompanySuffix = String.Empty
            End If
            ' The flags are passed to setValue as Boolean values, and LoadAll reads the same keys
            ' back with getBooleanValue.
            Call AdvantageCommonCode.Settings.setValue("Active" & lCompanySuffix, pCompanySettings(lCompanyNo).Enabled())
            Call AdvantageCommonCode.Settings.setValue("Name" & lCompanySuffix, pCompanySettings(lCompanyNo).Label())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54040746) & lCompanySuffix, pCompanySettings(lCompanyNo).Code())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54040682) & lCompanySuffix, pCompanySettings(lCompanyNo).Description())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54041108) & lCompanySuffix, pCompanySettings(lCompanyNo).Reference())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54041152) & lCompanySuffix, pCompanySettings(lCompanyNo).Category())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54049333) & lCompanySuffix, pCompanySettings(lCompanyNo).Visible())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54441276) & lCompanySuffix, pCompanySettings(lCompanyNo).Currency())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54441700) & lCompanySuffix, pCompanySettings(lCompanyNo).Prefix())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54441602) & lCompanySuffix, pCompanySettings(lCompanyNo).Suffix())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54301120) & lCompanySuffix, pCompanySettings(lCompanyNo).Locked())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54301001) & lCompanySuffix, pCompanySettings(lCompanyNo).Region())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54301027) & lCompanySuffix, pCompanySettings(lCompanyNo).Owner())
            Call AdvantageCommonCode.Settings.setValue(StringTable.GetString(-54301045) & lCompanySuffix, pCompanySettings(lCompanyNo).Host())
            ' Writes the port as held in the instance, including any default that LoadAll
            ' assigned.
            Call AdvantageCommonCode.Settings.setValue("SageWebServerPort" & lCompanySuffix, pCompanySettings(lCompanyNo).Port())
        Next
    End Sub

End Class
