Imports AdvantageCommonCode
Imports Newtonsoft.Json

''' <summary>
''' Builds the application's settings registry at startup and brings stored settings up to date.
''' LoadSettingsDatabase runs the fixed sequence: it prepares the database, calls
''' RegisterAllSettings to refill the Settings parameter table, ports values from the legacy file,
''' loads, and then reads the product value into AppState.productHelper. RegisterAllSettings resets
''' the table and calls sixteen private Add* helpers. Each helper calls Settings.addParameter with a
''' key, label, default, description, type, flags and section, and optionally an options list, a tie
''' to another key or a click handler. Most helpers also pass keys to Settings.registerOperation to
''' link them to numeric operation codes. Five of the helpers repeat their keys over slots 0 to 59,
''' and defaults read AppState.settingsDatabase and AppState.applicationFolder at the moment they
''' are built.
''' </summary>
Friend Module SettingsSeeder

    ''' <summary>
    ''' This is the startup sequence, and its order is fixed: make sure the database exists, rebuild
    ''' the parameter table, port old values, load, and only then read the product value. Any
    ''' exception along the way is reported and then rethrown.
    ''' </summary>
    Friend Sub LoadSettingsDatabase(settingsMigrationVersion As Integer)
        ' All five steps share this one Try, so the first step that throws skips every step after
        ' it. If registration fails, porting and loading never run, and AppState.productHelper
        ' keeps whatever value it held before this call. Because the handler is shared, the logged
        ' prefix is the same whichever step failed, and only the stack trace in the message shows
        ' where the failure came from.
        Try
            ' Make sure the database is there.
            Settings.createEmptySettingsDatabaseInstance(AppState.settingsDatabase, AppState.settingsDatabaseTemplate, ResourceStrings.GetString(-95970370), ResourceStrings.GetString(-96060719))
            ' We are running under the expectation that the data in the settings file is out of date and should be upgraded.
            RegisterAllSettings()
            ' By this point RegisterAllSettings has rebuilt the parameter table, so porting runs
            ' against the full set of keys registered in this module. The two resource-string
            ' arguments are the same ones given to createEmptySettingsDatabaseInstance above, so
            ' change them together. The version number is passed through from the caller
            ' unchanged.
            Settings.ensureSettingsHaveBeenPortedFromFile(AppState.settingsDatabase, AppState.settingsFileLegacy, ResourceStrings.GetString(-95970370), ResourceStrings.GetString(-96060719), settingsMigrationVersion)
            ' This runs after the port step, so whatever that step writes to the database is
            ' included in what gets loaded.
            Settings.loadSettings()
            ' The key is the one registered as an Integer with five listed values in
            ' AddGeneralParameters. It is read only after loadSettings, so it reflects the loaded
            ' value.
            AppState.productHelper = Settings.getNumericValue(ResourceStrings.GetString(-96060728))
        Catch ex As Exception
            ' The message is the prefix, then ex.Message, then a separator, then ex.StackTrace, so
            ' the full trace is shown as well as the text.
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, ResourceStrings.GetString(-96060765) & ex.Message & ResourceStrings.GetString(-96062089) & ex.StackTrace, 40100, 0, 0)
            ' A bare Throw rethrows the same exception with its original stack trace. The caller
            ' still receives the failure after it has been reported, so a partly loaded state
            ' never looks like a normal return.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole parameter table from nothing. Many defaults below are built by joining
    ''' text to AppState.settingsDatabase or AppState.applicationFolder when the call runs. Both
    ''' must already hold their final values, because changing them afterwards does not change
    ''' defaults that are already registered.
    ''' </summary>
    Friend Sub RegisterAllSettings()

        ' Every call starts from a fresh empty dictionary, so calling this again drops earlier
        ' registrations instead of merging with them. Keep this ahead of every Add* call below, or
        ' their entries are thrown away.
        Settings.setParameters(New Dictionary(Of String, Settings.Parameter))
        ' Each helper only adds to the table created just above and passes keys to
        ' registerOperation. None of them reads a setting back, so no registration here depends on
        ' values stored in the database or the legacy file. Those values are merged in only
        ' afterwards, by the port and load steps in LoadSettingsDatabase.
        AddGeneralParameters()
        ' AddLegacyDatabaseParameters, AddOperationParameters, AddStagedImportParameters,
        ' AddBackupParameters and AddMigrationParameters are the five helpers that loop over slots
        ' 0 to 59. Counting their unsuffixed keys, they make 900, 2890, 541, 720 and 98
        ' addParameter calls. That is 5149 of the 5229 calls this method makes in all, so the slot
        ' bound has far more effect on the table's size than anything else here.
        AddLegacyDatabaseParameters()
        ' AddOperationParameters is the first helper that calls registerOperation, and it does so
        ' only for the ten keys added after its slot loop. Codes it uses, such as 23, 48, 54, 86
        ' and 125, appear again in helpers called later in this sequence.
        AddOperationParameters()
        AddPackagingParameters()
        AddAgencyHubParameters()
        ' This call order sets when each key is added and registered, and it does not follow the
        ' order in which the helpers are declared below. AddCleanupParameters runs here, before
        ' AddHubImportParameters, even though its declaration comes later in the module.
        AddCleanupParameters()
        AddHubImportParameters()
        AddWorkstationParameters()
        AddHubImportStatusParameters()
        AddSmtpParameters()
        AddUdfParameters()
        AddStagedImportParameters()
        AddBackupParameters()
        AddMigrationParameters()
        ' AddSharedServerParameters links its keys to code 125. The six-code key in
        ' AddOperationParameters, which runs earlier in this sequence, was already given that
        ' code, so by the time this runs one key already carries it.
        AddSharedServerParameters()
        AddFinalProcessingParameters()

    End Sub

    ''' <summary>
    ''' These are single parameters with no slot suffix, and none is passed to registerOperation
    ''' here. Two of the folder defaults come from AppState.settingsDatabase.
    ''' </summary>
    Private Sub AddGeneralParameters()

        ' The default is AppState.settingsDatabase itself, copied into the default string when
        ' this call runs.
        Settings.addParameter(ResourceStrings.GetString(-95973415), ResourceStrings.GetString(-96062081), AppState.settingsDatabase, ResourceStrings.GetString(-96062127), Settings.ParameterType.Folder, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' This entry takes the same default as the parameter above it, AppState.settingsDatabase
        ' as it stands when this runs. It is filed under the Path section instead of General, and
        ' it has its own key, label and description.
        Settings.addParameter(ResourceStrings.GetString(-96007793), ResourceStrings.GetString(-96062166), AppState.settingsDatabase, ResourceStrings.GetString(-96062201), Settings.ParameterType.Folder, True, False, Settings.SettingsSection.Path, False, String.Empty, Nothing)

        ' The default is the settings database path with fixed text appended, taken at
        ' registration time.
        Settings.addParameter(ResourceStrings.GetString(-95970830), ResourceStrings.GetString(-96061989), AppState.settingsDatabase & ResourceStrings.GetString(-96062021), ResourceStrings.GetString(-96062040), Settings.ParameterType.Folder, True, False, Settings.SettingsSection.ExportCriteria, False, String.Empty, Nothing)

        ' The default is the same resource string used by the tied per-slot Integer in
        ' AddOperationParameters and by the first key in AddFinalProcessingParameters. Changing
        ' that text changes all three defaults at once, even though the last of them is typed
        ' String.
        Settings.addParameter(ResourceStrings.GetString(-96062376), ResourceStrings.GetString(-96062406), ResourceStrings.GetString(-96062223), ResourceStrings.GetString(-96062215), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ExportCriteria, False, String.Empty, Nothing)

        ' This is the second Integer in the ExportCriteria section. Like the Folder entry and the
        ' Integer just above it, it passes True then False as the sixth and seventh arguments.
        Settings.addParameter(ResourceStrings.GetString(-96002740), ResourceStrings.GetString(-96062305), ResourceStrings.GetString(-96061597), ResourceStrings.GetString(-96061587), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ExportCriteria, False, String.Empty, Nothing)

        ' AppState.productHelper is filled from this key at startup through getNumericValue. The
        ' default repeats the second entry of the five-item list.
        Settings.addParameter(ResourceStrings.GetString(-96060728), ResourceStrings.GetString(-96061656), ResourceStrings.GetString(-96060873), ResourceStrings.GetString(-96061454), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.General, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96060853), ResourceStrings.GetString(-96060873), ResourceStrings.GetString(-96060894), ResourceStrings.GetString(-96060912), ResourceStrings.GetString(-96060900)})

        ' CStr(False) gives "False", so this Boolean default is stored as text like every other
        ' default.
        Settings.addParameter(ResourceStrings.GetString(-96061483), ResourceStrings.GetString(-96061515), CStr(False), ResourceStrings.GetString(-96061544), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' This is the only parameter in this method that passes False as the sixth argument, and
        ' it also passes True as the seventh. Its default resource string is reused by the String
        ' in the General section further down and by the first key in AddWorkstationParameters.
        Settings.addParameter(ResourceStrings.GetString(-96061894), ResourceStrings.GetString(-96061941), ResourceStrings.GetString(-96007017), ResourceStrings.GetString(-96061741), Settings.ParameterType.String, False, True, Settings.SettingsSection.Logging, False, String.Empty, Nothing)

        ' The default resource string here is the same one used by the first Boolean in each of
        ' the three groups per slot in AddLegacyDatabaseParameters, and by two Boolean defaults in
        ' AddMigrationParameters.
        Settings.addParameter(ResourceStrings.GetString(-96006262), ResourceStrings.GetString(-96061806), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96063133), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Logging, False, String.Empty, Nothing)

        ' The label and the description are the same resource string, so editing that text changes
        ' both at once. The default is the Boolean default string most often used in this module.
        Settings.addParameter(ResourceStrings.GetString(-96063181), ResourceStrings.GetString(-96063216), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96063216), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' The default here is the resource string that almost every tie in this module passes in
        ' its final array. This Boolean is the only Package-section entry in this method.
        Settings.addParameter(ResourceStrings.GetString(-96063013), ResourceStrings.GetString(-96063056), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96063375), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' This entry shares its default string with the Boolean above it, but it is in the General
        ' section and passes False as the seventh argument where that one passes True.
        Settings.addParameter(ResourceStrings.GetString(-96063429), ResourceStrings.GetString(-96063465), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96063237), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' The default is the same resource string as that of the Logging String above it, but this
        ' entry passes True as the sixth argument where that one passes False.
        Settings.addParameter(ResourceStrings.GetString(-96007198), ResourceStrings.GetString(-96063331), ResourceStrings.GetString(-96007017), ResourceStrings.GetString(-96062621), Settings.ParameterType.String, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' Like every default in this module, this Integer's default is passed as text. The type
        ' argument alone marks it as numeric.
        Settings.addParameter(ResourceStrings.GetString(-96007229), ResourceStrings.GetString(-96062643), ResourceStrings.GetString(-96062658), ResourceStrings.GetString(-96062679), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' This is the only entry in this method that passes True as the ninth argument. Elsewhere,
        ' most entries that pass True there have String.Empty as their default, and this one has a
        ' resource string.
        Settings.addParameter(ResourceStrings.GetString(-96007259), ResourceStrings.GetString(-96062472), ResourceStrings.GetString(-96062510), ResourceStrings.GetString(-96062523), Settings.ParameterType.String, True, False, Settings.SettingsSection.General, True, String.Empty, Nothing)

    End Sub

    ''' <summary>
    ''' There are 15 parameters per slot, and 60 slots make 900 entries. They are spread over the
    ''' Workstations, ProductVersion, LegacyDatabases and Package sections. None is passed to
    ''' registerOperation here.
    ''' </summary>
    Private Sub AddLegacyDatabaseParameters()

        ' 0 To 59 is inclusive, which gives 60 slots. AddOperationParameters,
        ' AddStagedImportParameters, AddBackupParameters and AddMigrationParameters use the same
        ' bound. Change all of them together so that every slot has keys in every group.
        For index As Integer = 0 To 59

            ' The separator is read from resources on every pass and joined to the decimal form of
            ' the index. For index 7, the suffix is the separator followed by "7", and that suffix
            ' is appended to every key built in this pass.
            Dim parameterSuffix As String = ResourceStrings.GetString(-95969953) & index.ToString()
            ' Slot 0 keeps the bare key. Slots 1 to 59 get the separator plus the index, so index
            ' 12 becomes key, separator, "12". Only index 0 is special, which means a key ending
            ' in "1" belongs to the second slot.
            If index = 0 Then
                ' After this reset, slot 0's keys are exactly the base resource strings, with
                ' nothing appended. That is also how unsuffixed keys look in the rest of this
                ' module, so a base string used both here and outside a loop would name the same
                ' key as slot 0.
                parameterSuffix = String.Empty
            End If

            ' The first Boolean in each of the three section groups in this pass shares one
            ' default string and one description string, and each passes True, True. Only their
            ' key strings and labels differ.
            Settings.addParameter(ResourceStrings.GetString(-96073982) & parameterSuffix, ResourceStrings.GetString(-96062550), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96062894), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Workstations, False, String.Empty, Nothing)
            ' This Folder's default is a fixed resource string and is not built from AppState, so
            ' all 60 slots start with the same folder default. Only the key carries the slot
            ' suffix.
            Settings.addParameter(ResourceStrings.GetString(-96074639) & parameterSuffix, ResourceStrings.GetString(-96062920), ResourceStrings.GetString(-96062742), ResourceStrings.GetString(-96062810), Settings.ParameterType.Folder, True, False, Settings.SettingsSection.Workstations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96074622) & parameterSuffix, ResourceStrings.GetString(-96055990), ResourceStrings.GetString(-96056022), ResourceStrings.GetString(-96056044), Settings.ParameterType.String, True, False, Settings.SettingsSection.Workstations, False, String.Empty, Nothing)
            ' This String starts empty and passes True as the ninth argument. The last entry of
            ' the ProductVersion group below has the same shape, and so does the String two
            ' entries further down in this group.
            Settings.addParameter(ResourceStrings.GetString(-96073918) & parameterSuffix, ResourceStrings.GetString(-96055839), String.Empty, ResourceStrings.GetString(-96055871), Settings.ParameterType.String, True, False, Settings.SettingsSection.Workstations, True, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96075314) & parameterSuffix, ResourceStrings.GetString(-96055892), ResourceStrings.GetString(-96056193), ResourceStrings.GetString(-96056214), Settings.ParameterType.String, True, False, Settings.SettingsSection.Workstations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96075374) & parameterSuffix, ResourceStrings.GetString(-96056302), String.Empty, ResourceStrings.GetString(-96056091), Settings.ParameterType.String, True, False, Settings.SettingsSection.Workstations, True, String.Empty, Nothing)

            ' The ProductVersion group repeats the shapes of the first four Workstations entries
            ' in order: a Boolean, a Folder, a String with a resource default, and an empty String
            ' that passes True as the ninth argument.
            Settings.addParameter(ResourceStrings.GetString(-96064301) & parameterSuffix, ResourceStrings.GetString(-96056135), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96062894), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.ProductVersion, False, String.Empty, Nothing)
            ' As in the Workstations group, this Folder default is the same fixed resource string
            ' in every slot. The ProductVersion and Workstations folders use different strings.
            Settings.addParameter(ResourceStrings.GetString(-96064328) & parameterSuffix, ResourceStrings.GetString(-96055425), ResourceStrings.GetString(-96055536), ResourceStrings.GetString(-96055322), Settings.ParameterType.Folder, True, False, Settings.SettingsSection.ProductVersion, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96064384) & parameterSuffix, ResourceStrings.GetString(-96055415), ResourceStrings.GetString(-96055704), ResourceStrings.GetString(-96055722), Settings.ParameterType.String, True, False, Settings.SettingsSection.ProductVersion, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96063646) & parameterSuffix, ResourceStrings.GetString(-96055774), String.Empty, ResourceStrings.GetString(-96055807), Settings.ParameterType.String, True, False, Settings.SettingsSection.ProductVersion, True, String.Empty, Nothing)

            ' The LegacyDatabases group opens with the same Boolean shape as the two groups above.
            ' It has four entries, and one of them is the only Button parameter in this module.
            Settings.addParameter(ResourceStrings.GetString(-96006796) & parameterSuffix, ResourceStrings.GetString(-96055573), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96062894), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.LegacyDatabases, False, String.Empty, Nothing)
            ' This is the only Button row. It passes a text value where the others pass
            ' String.Empty, and it supplies a click handler. The same lambda is registered for all
            ' 60 slots and calls ActSession.LogOff with no slot argument, so the button in any
            ' slot runs the same log-off.
            Settings.addParameter(ResourceStrings.GetString(-96006807) & parameterSuffix, ResourceStrings.GetString(-96055638), ResourceStrings.GetString(-96055677), ResourceStrings.GetString(-96056964), Settings.ParameterType.Button, True, False, Settings.SettingsSection.LegacyDatabases, False, ResourceStrings.GetString(-96057023), New EventHandler(Sub(sender As Object, args As EventArgs) ActSession.LogOff()))
            ' This String and the next have resource defaults, and both pass True then False as
            ' the sixth and seventh arguments, as the Strings in the groups above do.
            Settings.addParameter(ResourceStrings.GetString(-96006817) & parameterSuffix, ResourceStrings.GetString(-96057047), ResourceStrings.GetString(-96057063), ResourceStrings.GetString(-96057075), Settings.ParameterType.String, True, False, Settings.SettingsSection.LegacyDatabases, False, String.Empty, Nothing)
            ' This entry passes True as the ninth argument even though its default is a non-empty
            ' resource string. Most other entries that pass True there start empty.
            Settings.addParameter(ResourceStrings.GetString(-96006835) & parameterSuffix, ResourceStrings.GetString(-96056867), ResourceStrings.GetString(-96056911), ResourceStrings.GetString(-96056928), Settings.ParameterType.String, True, False, Settings.SettingsSection.LegacyDatabases, True, String.Empty, Nothing)

            ' Labels count from 1, so slot 0 is shown as 1 and slot 59 as 60. The default is
            ' CStr(8250 + index): slot 0 gets "8250", slot 1 gets "8251" and slot 59 gets "8309",
            ' so no two slots share a default. Raising the slot bound would continue the same run.
            Settings.addParameter(ResourceStrings.GetString(-96063676) & parameterSuffix, ResourceStrings.GetString(-96057232) & CStr(index + 1) & ResourceStrings.GetString(-96003004), CStr(8250 + index), ResourceStrings.GetString(-96057253), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        Next index

    End Sub

    ''' <summary>
    ''' There are 48 parameters per slot, and 60 slots make 2880 entries. Ten unsuffixed parameters
    ''' follow the loop, and each one is linked to one or more operation codes.
    ''' </summary>
    Private Sub AddOperationParameters()

        ' The suffix is declared once outside the loop and reassigned at the start of every pass.
        ' Each iteration therefore replaces the previous slot's suffix before any key in that pass
        ' is built.
        Dim parameterSuffix As String

        ' Within one pass, every tie points to a key added earlier in the same pass. Each slot's
        ' group is complete before the next slot begins, and no slot refers to another slot's
        ' keys.
        For index As Integer = 0 To 59

            ' The suffix rule is the same as in the other slot loops: slot 0 gets no suffix, and
            ' every other slot gets the separator plus the index.
            parameterSuffix = ResourceStrings.GetString(-95969953) & index.ToString()
            If index = 0 Then
                parameterSuffix = String.Empty
            End If

            ' The first twelve keys in each pass are plain Strings in the Operations section. Four
            ' of them start from one of two shared defaults and eight start empty. This entry and
            ' the next share one description, and they use the two shared defaults in the same
            ' order.
            Settings.addParameter(ResourceStrings.GetString(-96057343) & parameterSuffix, ResourceStrings.GetString(-96057095), ResourceStrings.GetString(-96057141), ResourceStrings.GetString(-96057157), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96056453) & parameterSuffix, ResourceStrings.GetString(-96056485), ResourceStrings.GetString(-96056554), ResourceStrings.GetString(-96057157), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96056327) & parameterSuffix, ResourceStrings.GetString(-96056364), String.Empty, ResourceStrings.GetString(-96056406), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96056805) & parameterSuffix, ResourceStrings.GetString(-96056606), String.Empty, ResourceStrings.GetString(-96056671), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96058103) & parameterSuffix, ResourceStrings.GetString(-96057861), String.Empty, ResourceStrings.GetString(-96057905), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96058282) & parameterSuffix, ResourceStrings.GetString(-96058320), String.Empty, ResourceStrings.GetString(-96058355), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' This pair mirrors the first pair of the pass. It uses the same two defaults in the
            ' same order and shares a description of its own between the two entries.
            Settings.addParameter(ResourceStrings.GetString(-96058220) & parameterSuffix, ResourceStrings.GetString(-96058227), ResourceStrings.GetString(-96057141), ResourceStrings.GetString(-96057509), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96057577) & parameterSuffix, ResourceStrings.GetString(-96057352), ResourceStrings.GetString(-96056554), ResourceStrings.GetString(-96057509), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96057393) & parameterSuffix, ResourceStrings.GetString(-96057429), String.Empty, ResourceStrings.GetString(-96057731), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96057622) & parameterSuffix, ResourceStrings.GetString(-96057678), String.Empty, ResourceStrings.GetString(-96057715), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96058927) & parameterSuffix, ResourceStrings.GetString(-96058940), String.Empty, ResourceStrings.GetString(-96058988), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96059337) & parameterSuffix, ResourceStrings.GetString(-96059374), String.Empty, ResourceStrings.GetString(-96059157), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The default is the first entry of its own two-item list. AddStagedImportParameters
            ' uses the same list.
            Settings.addParameter(ResourceStrings.GetString(-96059250) & parameterSuffix, ResourceStrings.GetString(-96058497), ResourceStrings.GetString(-96058532), ResourceStrings.GetString(-96058553), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96058532), ResourceStrings.GetString(-96058429)})
            ' Four per-slot Integers follow, each with a fixed default. The first default string
            ' reappears at a later Integer in this pass, at one of the keys after the loop, and at
            ' an Integer in AddPackagingParameters.
            Settings.addParameter(ResourceStrings.GetString(-96058418) & parameterSuffix, ResourceStrings.GetString(-96058456), ResourceStrings.GetString(-96058783), ResourceStrings.GetString(-96058774), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96058875) & parameterSuffix, ResourceStrings.GetString(-96058650), ResourceStrings.GetString(-96058700), ResourceStrings.GetString(-96058691), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96051860) & parameterSuffix, ResourceStrings.GetString(-96051893), ResourceStrings.GetString(-96051921), ResourceStrings.GetString(-96051945), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' This default string is also used by the six-code key after the loop, by the first
            ' Smtp key, and by two per-slot Integers in AddBackupParameters.
            Settings.addParameter(ResourceStrings.GetString(-96052168) & parameterSuffix, ResourceStrings.GetString(-96052195), ResourceStrings.GetString(-95962809), ResourceStrings.GetString(-96051997), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' These four Strings alternate between the same two defaults used by the first pairs
            ' in this pass. The first two share their descriptions with the two tied Strings later
            ' in the pass, and those also use the same two defaults.
            Settings.addParameter(ResourceStrings.GetString(-96051360) & parameterSuffix, ResourceStrings.GetString(-96051386), ResourceStrings.GetString(-96057141), ResourceStrings.GetString(-96051434), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96051223) & parameterSuffix, ResourceStrings.GetString(-96051273), ResourceStrings.GetString(-96056554), ResourceStrings.GetString(-96051600), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96051636) & parameterSuffix, ResourceStrings.GetString(-96051669), ResourceStrings.GetString(-96057141), ResourceStrings.GetString(-96051466), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96051521) & parameterSuffix, ResourceStrings.GetString(-96051578), ResourceStrings.GetString(-96056554), ResourceStrings.GetString(-96052909), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' These two Booleans share a default string. The second of them is the key that the
            ' following tied Integer names, with the same slot suffix.
            Settings.addParameter(ResourceStrings.GetString(-96052992) & parameterSuffix, ResourceStrings.GetString(-96052778), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96052839), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96053044) & parameterSuffix, ResourceStrings.GetString(-96052368), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96052422), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The trailing arrays tie this entry to the key added just above, with the slot suffix
            ' appended. Slot 5's entry is tied to slot 5's key, not slot 0's. Keep the suffix on
            ' both the key and the tie.
            Settings.addParameter(ResourceStrings.GetString(-96052351) & parameterSuffix, ResourceStrings.GetString(-96052670), ResourceStrings.GetString(-96062223), ResourceStrings.GetString(-96052510), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96053044) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            ' Of these three Booleans, only the first passes False as the seventh argument, and
            ' the middle one has a different default from the other two. The third is the key that
            ' the following list-backed String is tied to.
            Settings.addParameter(ResourceStrings.GetString(-96053928) & parameterSuffix, ResourceStrings.GetString(-96053972), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96053787), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96054254) & parameterSuffix, ResourceStrings.GetString(-96054018), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96054077), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96053385) & parameterSuffix, ResourceStrings.GetString(-96053415), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96053466), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The first value in the list carries the slot suffix, so that list differs from slot
            ' to slot. The entry is tied to the same slot's key added just above.
            Settings.addParameter(ResourceStrings.GetString(-96053266) & parameterSuffix, ResourceStrings.GetString(-96053320), ResourceStrings.GetString(-96053362), ResourceStrings.GetString(-96053678), Settings.ParameterType.String, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96053362) & parameterSuffix, ResourceStrings.GetString(-96053737)}, New String() {ResourceStrings.GetString(-96053385) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            ' This Boolean and the next have different defaults. Only the second is named by the
            ' two tied Strings that follow, so the first has nothing tied to it.
            Settings.addParameter(ResourceStrings.GetString(-96053513) & parameterSuffix, ResourceStrings.GetString(-96053565), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96053615), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96054950) & parameterSuffix, ResourceStrings.GetString(-96054978), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96055028), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' This entry and the next one are both tied to the same slot's Boolean added just
            ' before them, and both use the same value in the trailing array.
            Settings.addParameter(ResourceStrings.GetString(-96054871) & parameterSuffix, ResourceStrings.GetString(-96054911), ResourceStrings.GetString(-96057141), ResourceStrings.GetString(-96051434), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96054950) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            Settings.addParameter(ResourceStrings.GetString(-96055198) & parameterSuffix, ResourceStrings.GetString(-96055230), ResourceStrings.GetString(-96056554), ResourceStrings.GetString(-96051600), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96054950) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            ' This is the Boolean that the next entry is tied to. That entry also reuses this
            ' Boolean's description string, so the two rows show the same description.
            Settings.addParameter(ResourceStrings.GetString(-96055252) & parameterSuffix, ResourceStrings.GetString(-96055072), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96055124), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The key and the label use the same resource string. The entry is tied to the same
            ' slot's Boolean added just above.
            Settings.addParameter(ResourceStrings.GetString(-96054326) & parameterSuffix, ResourceStrings.GetString(-96054326), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96055124), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96055252) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            ' This is the first of three list-backed Strings in this stretch, and in each of them
            ' the default is the first item of its own list. The list used here is the one reused
            ' by the last per-slot parameter in AddBackupParameters.
            Settings.addParameter(ResourceStrings.GetString(-96054386) & parameterSuffix, ResourceStrings.GetString(-96054700), ResourceStrings.GetString(-96054731), ResourceStrings.GetString(-96054746), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96054731), ResourceStrings.GetString(-96054591), ResourceStrings.GetString(-96054606)})
            ' This list has two options, and the default is the first of them. No other parameter
            ' in this module uses this list.
            Settings.addParameter(ResourceStrings.GetString(-96054621) & parameterSuffix, ResourceStrings.GetString(-96054647), ResourceStrings.GetString(-96047768), ResourceStrings.GetString(-96047782), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96047768), ResourceStrings.GetString(-96047853)})
            Settings.addParameter(ResourceStrings.GetString(-96047867) & parameterSuffix, ResourceStrings.GetString(-96047636), String.Empty, ResourceStrings.GetString(-96047669), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The default is the first of its two options. Like the other lists in this pass
            ' except one, the options do not change from slot to slot.
            Settings.addParameter(ResourceStrings.GetString(-96047729) & parameterSuffix, ResourceStrings.GetString(-96048048), ResourceStrings.GetString(-96048100), ResourceStrings.GetString(-96048120), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96048100), ResourceStrings.GetString(-96047977)})
            ' This Boolean passes True as the seventh argument and is named by both tied Booleans
            ' that follow. The second of those also reuses this entry's description string.
            Settings.addParameter(ResourceStrings.GetString(-96047995) & parameterSuffix, ResourceStrings.GetString(-96047261), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96047326), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' This entry and the next one are both tied to the Boolean that opens this group, with
            ' the slot suffix appended so each slot refers to its own key.
            Settings.addParameter(ResourceStrings.GetString(-96047175) & parameterSuffix, ResourceStrings.GetString(-96047217), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96047599), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96047995) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            Settings.addParameter(ResourceStrings.GetString(-96048771) & parameterSuffix, ResourceStrings.GetString(-96048826), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96047326), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96047995) & parameterSuffix}, New String() {ResourceStrings.GetString(-96063098)})
            ' Unlike the list-backed Strings above, this default is the last item of its
            ' three-item list, not the first. Changing the order of the list does not change the
            ' default, because the default is passed separately.
            Settings.addParameter(ResourceStrings.GetString(-96048679) & parameterSuffix, ResourceStrings.GetString(-96048691), ResourceStrings.GetString(-96048747), ResourceStrings.GetString(-96048762), Settings.ParameterType.String, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96049129), ResourceStrings.GetString(-96049144), ResourceStrings.GetString(-96048747)})
            ' Every per-slot entry from here to the end of the pass passes True as both the sixth
            ' and the seventh arguments, and none of them is tied to another key.
            Settings.addParameter(ResourceStrings.GetString(-96048903) & parameterSuffix, ResourceStrings.GetString(-96048939), ResourceStrings.GetString(-96048974), ResourceStrings.GetString(-96048987), Settings.ParameterType.String, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96048340) & parameterSuffix, ResourceStrings.GetString(-96048135), ResourceStrings.GetString(-96048177), ResourceStrings.GetString(-96048200), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96048577) & parameterSuffix, ResourceStrings.GetString(-96048628), ResourceStrings.GetString(-96048446), ResourceStrings.GetString(-96048438), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' The default is the same resource string as the fourth Integer earlier in this pass.
            ' The default of the next entry matches the first of those earlier Integers.
            Settings.addParameter(ResourceStrings.GetString(-96049871) & parameterSuffix, ResourceStrings.GetString(-96049890), ResourceStrings.GetString(-96051921), ResourceStrings.GetString(-96049708), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.addParameter(ResourceStrings.GetString(-96050085) & parameterSuffix, ResourceStrings.GetString(-96050139), ResourceStrings.GetString(-96058783), ResourceStrings.GetString(-96049950), Settings.ParameterType.Integer, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            ' This is the last per-slot key. Its default is the first of its three options, and
            ' the loop then moves to the next slot.
            Settings.addParameter(ResourceStrings.GetString(-96049324) & parameterSuffix, ResourceStrings.GetString(-96049348), ResourceStrings.GetString(-96049158), ResourceStrings.GetString(-96049172), Settings.ParameterType.String, True, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96049158), ResourceStrings.GetString(-96049277), ResourceStrings.GetString(-96049551)})

        Next index

        ' From here on, each parameter is passed to registerOperation straight after it is added.
        ' A key that is never passed to registerOperation gets no operation link from this method.
        Settings.addParameter(ResourceStrings.GetString(-96049538), ResourceStrings.GetString(-96049578), String.Empty, ResourceStrings.GetString(-96049629), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        ' Code 48 is passed for the five keys in a row starting here. AddPackagingParameters
        ' passes 48 for its two Integer keys as well, so seven keys in all share that code.
        Settings.registerOperation(ResourceStrings.GetString(-96049538), 48)

        Settings.addParameter(ResourceStrings.GetString(-96049429), ResourceStrings.GetString(-96049461), String.Empty, ResourceStrings.GetString(-96049510), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96049429), 48)

        ' The default of this Integer is a resource string used nowhere else in this module. It is
        ' still registered under code 48, like the keys on either side of it.
        Settings.addParameter(ResourceStrings.GetString(-96050724), ResourceStrings.GetString(-96050799), ResourceStrings.GetString(-96051094), ResourceStrings.GetString(-96051117), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96050724), 48)

        Settings.addParameter(ResourceStrings.GetString(-96050965), ResourceStrings.GetString(-96051020), String.Empty, ResourceStrings.GetString(-96050318), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96050965), 48)

        ' This is the only Boolean in the group of five keys registered under code 48, and it
        ' passes True then False like the others in this group.
        Settings.addParameter(ResourceStrings.GetString(-96050418), ResourceStrings.GetString(-96050202), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96050212), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96050418), 48)

        Settings.addParameter(ResourceStrings.GetString(-96050570), ResourceStrings.GetString(-96050618), ResourceStrings.GetString(-96050677), ResourceStrings.GetString(-96050444), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        ' Code 42 appears only here in this module. This key's default string is the same as that
        ' of the next Integer, which is registered under two other codes.
        Settings.registerOperation(ResourceStrings.GetString(-96050570), 42)

        ' This key is linked to two codes, with one registerOperation call per code.
        Settings.addParameter(ResourceStrings.GetString(-96050549), ResourceStrings.GetString(-96043696), ResourceStrings.GetString(-96050677), ResourceStrings.GetString(-96043748), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        ' Code 53 appears only for this key. Code 54, passed next, is given again to the six-code
        ' key below, so two keys share it.
        Settings.registerOperation(ResourceStrings.GetString(-96050549), 53)
        Settings.registerOperation(ResourceStrings.GetString(-96050549), 54)

        ' This call and the next two use the shorter argument list, without the handler argument.
        Settings.addParameter(ResourceStrings.GetString(-96043622), ResourceStrings.GetString(-96043932), String.Empty, ResourceStrings.GetString(-96043982), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty)
        ' Code 114 is passed only for this key and the next one. Both are added with the shorter
        ' argument list.
        Settings.registerOperation(ResourceStrings.GetString(-96043622), 114)

        Settings.addParameter(ResourceStrings.GetString(-96044018), ResourceStrings.GetString(-96043814), ResourceStrings.GetString(-96058783), ResourceStrings.GetString(-96043863), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty)
        Settings.registerOperation(ResourceStrings.GetString(-96044018), 114)

        ' This one key is linked to six operation codes. 125 and 86 are also used by
        ' AddSharedServerParameters and AddHubImportStatusParameters.
        Settings.addParameter(ResourceStrings.GetString(-96043161), ResourceStrings.GetString(-96043188), ResourceStrings.GetString(-95962809), ResourceStrings.GetString(-96043239), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty)
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 125)
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 54)
        ' Code 23 is also passed for the two Integer keys in AddPackagingParameters, so three keys
        ' share it.
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 23)
        ' Codes 74 and 73 are passed only for this key. They are registered one after the other,
        ' in that order.
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 74)
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 73)
        Settings.registerOperation(ResourceStrings.GetString(-96043161), 86)

    End Sub

    ''' <summary>
    ''' Only some of these keys are linked to operations, through codes 60 and 84. The two Json
    ''' parameters and the Boolean added right after the first one are never passed to
    ''' registerOperation here.
    ''' </summary>
    Private Sub AddHubImportParameters()

        ' Code 60 appears only for this key in this module. Its default string is shared with the
        ' code-42 and two-code Integers in AddOperationParameters, and with the first Integer in
        ' AddHubImportStatusParameters.
        Settings.addParameter(ResourceStrings.GetString(-96043424), ResourceStrings.GetString(-96043444), ResourceStrings.GetString(-96050677), ResourceStrings.GetString(-96043273), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.LegacyDatabases, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96043424), 60)

        ' This Boolean is the only entry in this method that passes True as the seventh argument.
        ' Its description string is reused by the Boolean in the General section further down.
        Settings.addParameter(ResourceStrings.GetString(-96044700), ResourceStrings.GetString(-96044728), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96044773), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.LegacyDatabases, False, String.Empty, Nothing)

        ' This is a Json parameter with an empty default. Another Json parameter further down in
        ' this method shares its description string.
        Settings.addParameter(ResourceStrings.GetString(-96044603), ResourceStrings.GetString(-96044609), String.Empty, ResourceStrings.GetString(-96044661), Settings.ParameterType.Json, True, False, Settings.SettingsSection.LegacyDatabases, False, String.Empty, Nothing)

        ' The section switches from LegacyDatabases to General here. From this entry on, every
        ' parameter except the second Json one is passed to registerOperation with code 84.
        Settings.addParameter(ResourceStrings.GetString(-96045011), ResourceStrings.GetString(-96044807), ResourceStrings.GetString(-96050677), ResourceStrings.GetString(-96044894), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96045011), 84)

        ' This Boolean shares its description with the unregistered LegacyDatabases Boolean above.
        ' Unlike that one, it is linked to code 84 and passes False as the seventh argument.
        Settings.addParameter(ResourceStrings.GetString(-96044224), ResourceStrings.GetString(-96044252), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96044773), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96044224), 84)

        Settings.addParameter(ResourceStrings.GetString(-96044043), ResourceStrings.GetString(-96044049), String.Empty, ResourceStrings.GetString(-96044661), Settings.ParameterType.Json, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)

        ' This is the only String registered here. Its default is a resource string, where both
        ' Json entries start empty.
        Settings.addParameter(ResourceStrings.GetString(-96044103), ResourceStrings.GetString(-96044141), ResourceStrings.GetString(-96044148), ResourceStrings.GetString(-96044417), Settings.ParameterType.String, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96044103), 84)

        Settings.addParameter(ResourceStrings.GetString(-96044505), ResourceStrings.GetString(-96044541), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96044310), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96044505), 84)

    End Sub

    ''' <summary>
    ''' The two Integer keys added partway through are linked to four codes after all the parameters
    ''' before them have been added. The Package entries further down are tied to Booleans in the
    ''' same section.
    ''' </summary>
    Private Sub AddPackagingParameters()

        ' This list holds the two Integer keys that are linked to operation codes in the loop
        ' below. It is built only after every parameter above it has been added.
        Dim operationParameters As List(Of String)

        ' The HubImport stretch starts with a list-backed String whose default is the first of its
        ' two options.
        Settings.addParameter(ResourceStrings.GetString(-96002458), ResourceStrings.GetString(-96044369), ResourceStrings.GetString(-96002772), ResourceStrings.GetString(-96044407), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96002772), ResourceStrings.GetString(-96003031)})

        Settings.addParameter(ResourceStrings.GetString(-96002465), ResourceStrings.GetString(-96045743), ResourceStrings.GetString(-96045752), ResourceStrings.GetString(-96045787), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        ' This Integer has its own default and is not registered under any code in this method.
        ' Only the two later Integers named in the list are registered.
        Settings.addParameter(ResourceStrings.GetString(-96002512), ResourceStrings.GetString(-96045591), ResourceStrings.GetString(-96045602), ResourceStrings.GetString(-96045625), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96002544), ResourceStrings.GetString(-96045685), String.Empty, ResourceStrings.GetString(-96046044), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96002549), ResourceStrings.GetString(-96045836), ResourceStrings.GetString(-96045844), ResourceStrings.GetString(-96045886), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        ' The last argument is the key of the parameter added immediately after this one. The
        ' Nothing values before it keep the positional arguments lined up. If either key changes,
        ' change both.
        Settings.addParameter(ResourceStrings.GetString(-96002307), ResourceStrings.GetString(-96045940), String.Empty, ResourceStrings.GetString(-96045211), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, True, String.Empty, Nothing, Nothing, Nothing, Nothing, ResourceStrings.GetString(-95961395))

        Settings.addParameter(ResourceStrings.GetString(-95961395), ResourceStrings.GetString(-96045279), String.Empty, ResourceStrings.GetString(-96045283), Settings.ParameterType.String, True, False, Settings.SettingsSection.HubImport, True, String.Empty, Nothing)

        ' These two Booleans share a default, and only the second passes True as the seventh
        ' argument. Neither one is passed to registerOperation.
        Settings.addParameter(ResourceStrings.GetString(-96002497), ResourceStrings.GetString(-96045119), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96045138), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96045457), ResourceStrings.GetString(-96045495), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96045531), Settings.ParameterType.Boolean, True, True, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        ' This key and the next are the two Integers named in the registration list further down.
        ' Their addParameter calls come before the Package entries, but registerOperation for them
        ' runs only after those entries have been added.
        Settings.addParameter(ResourceStrings.GetString(-95973429), ResourceStrings.GetString(-96045320), ResourceStrings.GetString(-96058783), ResourceStrings.GetString(-96045352), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        ' The default resource string here is used by no other parameter in this module, unlike
        ' the first of the two Integers, whose default is shared.
        Settings.addParameter(ResourceStrings.GetString(-95973468), ResourceStrings.GetString(-96046743), ResourceStrings.GetString(-96046794), ResourceStrings.GetString(-96046785), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.HubImport, False, String.Empty, Nothing)

        ' This is the first Package-section entry in this method, and every later parameter here
        ' is also in Package.
        Settings.addParameter(ResourceStrings.GetString(-96046608), ResourceStrings.GetString(-96046624), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96046666), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' This entry and the next two are tied to the Boolean added just above, and all three use
        ' the same value in the trailing array.
        Settings.addParameter(ResourceStrings.GetString(-96047026), ResourceStrings.GetString(-96047069), String.Empty, ResourceStrings.GetString(-96047075), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96046608)}, New String() {ResourceStrings.GetString(-96063098)})

        ' This is the second of the three Strings tied to the same Boolean, and like the other two
        ' it starts empty.
        Settings.addParameter(ResourceStrings.GetString(-96046881), ResourceStrings.GetString(-96046924), String.Empty, ResourceStrings.GetString(-96046930), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96046608)}, New String() {ResourceStrings.GetString(-96063098)})

        Settings.addParameter(ResourceStrings.GetString(-96046256), ResourceStrings.GetString(-96046269), String.Empty, ResourceStrings.GetString(-96046277), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96046608)}, New String() {ResourceStrings.GetString(-96063098)})

        ' Both Integer keys are linked to codes 23, 34, 48 and 110, which makes eight
        ' registrations. Code 48 is also used in AddOperationParameters.
        operationParameters = New List(Of String) From {ResourceStrings.GetString(-95973429), ResourceStrings.GetString(-95973468)}
        ' Each key gets all four codes before the loop moves to the next key. The registrations
        ' therefore run key by key: the first Integer with 23, 34, 48 and 110, and then the second
        ' Integer with the same four codes.
        For Each operationParameter As String In operationParameters
            Settings.registerOperation(operationParameter, 23)
            ' Code 34 appears only in this loop. Code 110, passed two calls later, also appears
            ' only here.
            Settings.registerOperation(operationParameter, 34)
            Settings.registerOperation(operationParameter, 48)
            Settings.registerOperation(operationParameter, 110)
        Next

        ' After the registration loop, this entry and the four that follow are single parameters,
        ' and none of the five is passed to registerOperation.
        Settings.addParameter(ResourceStrings.GetString(-95961990), ResourceStrings.GetString(-96046140), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96046162), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' This Integer's default string is the one shared with Integers in AddOperationParameters
        ' and with the last key in AddFinalProcessingParameters.
        Settings.addParameter(ResourceStrings.GetString(-96046482), ResourceStrings.GetString(-96046529), ResourceStrings.GetString(-96051921), ResourceStrings.GetString(-96046355), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' This Boolean and the next share a default string. Only the second is named by the tied
        ' Integer that closes this method.
        Settings.addParameter(ResourceStrings.GetString(-96046454), ResourceStrings.GetString(-96039575), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96039627), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96039838), ResourceStrings.GetString(-96039863), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96039935), Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' This entry is tied to the Boolean added just above.
        Settings.addParameter(ResourceStrings.GetString(-96039770), ResourceStrings.GetString(-96039042), ResourceStrings.GetString(-96039080), ResourceStrings.GetString(-96039103), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96039838)}, New String() {ResourceStrings.GetString(-96063098)})

    End Sub

    ''' <summary>
    ''' Five keys are each linked to eight codes, which makes 40 registrations.
    ''' </summary>
    Private Sub AddAgencyHubParameters()

        ' This holds the five AgencyHubImport keys so that the same eight codes can be applied to
        ' each of them in one loop.
        Dim operationParameters As List(Of String)

        ' The first three keys have resource defaults. The fourth starts empty and passes True as
        ' the ninth argument, and the fifth again has a resource default.
        Settings.addParameter(ResourceStrings.GetString(-96038930), ResourceStrings.GetString(-96038970), ResourceStrings.GetString(-96038980), ResourceStrings.GetString(-96038995), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96039340), ResourceStrings.GetString(-96039350), ResourceStrings.GetString(-96039385), ResourceStrings.GetString(-96039407), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)

        ' This default string is reused by one key each in AddWorkstationParameters,
        ' AddHubImportStatusParameters and AddUdfParameters, and in each of those helpers it comes
        ' just before the empty last key.
        Settings.addParameter(ResourceStrings.GetString(-96039169), ResourceStrings.GetString(-96039207), ResourceStrings.GetString(-96039234), ResourceStrings.GetString(-96039257), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96040596), ResourceStrings.GetString(-96040634), String.Empty, ResourceStrings.GetString(-96040661), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, True, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96040465), ResourceStrings.GetString(-96040511), ResourceStrings.GetString(-96040519), ResourceStrings.GetString(-96040541), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)

        ' The list order differs from the order the keys were added, but only keys named in the
        ' list get operation links. A key added above and left out of the list would get none.
        operationParameters = New List(Of String) From {ResourceStrings.GetString(-96038930), ResourceStrings.GetString(-96039340), ResourceStrings.GetString(-96040596), ResourceStrings.GetString(-96039169), ResourceStrings.GetString(-96040465)}
        ' Code 32 is the only one of these eight that is also used elsewhere, in
        ' AddCleanupParameters. The other seven codes appear only in this loop.
        For Each operationParameter As String In operationParameters
            Settings.registerOperation(operationParameter, 30)
            Settings.registerOperation(operationParameter, 27)
            Settings.registerOperation(operationParameter, 36)
            Settings.registerOperation(operationParameter, 32)
            Settings.registerOperation(operationParameter, 19)
            Settings.registerOperation(operationParameter, 20)
            Settings.registerOperation(operationParameter, 37)
            Settings.registerOperation(operationParameter, 31)
        Next

    End Sub

    ''' <summary>
    ''' All four parameters are in the Package section and are linked to code 84.
    ''' AddHubImportParameters also uses code 84.
    ''' </summary>
    Private Sub AddWorkstationParameters()

        ' This list names the fourth key before the third. That changes only the order of the
        ' registerOperation calls, not which keys are linked.
        Dim operationParameters As List(Of String)

        ' This description string is shared with the second key in AddHubImportStatusParameters,
        ' and this default is shared with two entries in AddGeneralParameters.
        Settings.addParameter(ResourceStrings.GetString(-96040841), ResourceStrings.GetString(-96040849), ResourceStrings.GetString(-96007017), ResourceStrings.GetString(-96040891), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96040952), ResourceStrings.GetString(-96040706), ResourceStrings.GetString(-96040741), ResourceStrings.GetString(-96040764), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96040786), ResourceStrings.GetString(-96040824), ResourceStrings.GetString(-96039234), ResourceStrings.GetString(-96040089), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, False, String.Empty, Nothing)

        ' As in the two helpers that follow it, the last key here starts empty and passes True as
        ' the ninth argument.
        Settings.addParameter(ResourceStrings.GetString(-96040152), ResourceStrings.GetString(-96040190), String.Empty, ResourceStrings.GetString(-96039967), Settings.ParameterType.String, True, False, Settings.SettingsSection.Package, True, String.Empty, Nothing)

        operationParameters = New List(Of String) From {ResourceStrings.GetString(-96040841), ResourceStrings.GetString(-96040952), ResourceStrings.GetString(-96040152), ResourceStrings.GetString(-96040786)}
        For Each operationParameter As String In operationParameters
            ' Code 84 ends up on eight keys: the four in this list and four in
            ' AddHubImportParameters.
            Settings.registerOperation(operationParameter, 84)
        Next

    End Sub

    ''' <summary>
    ''' Five Operations-section keys are all linked to code 86, the same code that appears in the
    ''' last group of AddOperationParameters.
    ''' </summary>
    Private Sub AddHubImportStatusParameters()

        ' This list names the five keys in the same order in which they were added, so the
        ' registrations follow the add order.
        Dim operationParameters As List(Of String)

        ' This is the only Integer in this method, and the rest are Strings. The description of
        ' the next entry is the same resource string as that of the first key in
        ' AddWorkstationParameters.
        Settings.addParameter(ResourceStrings.GetString(-96040031), ResourceStrings.GetString(-96040052), ResourceStrings.GetString(-96050677), ResourceStrings.GetString(-96040400), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96040238), ResourceStrings.GetString(-96040269), ResourceStrings.GetString(-96040301), ResourceStrings.GetString(-96040891), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)

        ' This default and the next one are the same resource strings as the third and fourth
        ' defaults in AddUdfParameters.
        Settings.addParameter(ResourceStrings.GetString(-96041614), ResourceStrings.GetString(-96041647), ResourceStrings.GetString(-96041649), ResourceStrings.GetString(-96041693), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96041520), ResourceStrings.GetString(-96041549), ResourceStrings.GetString(-96039234), ResourceStrings.GetString(-96041595), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96041929), ResourceStrings.GetString(-96041958), String.Empty, ResourceStrings.GetString(-96041748), Settings.ParameterType.String, True, False, Settings.SettingsSection.Operations, True, String.Empty, Nothing)

        operationParameters = New List(Of String) From {ResourceStrings.GetString(-96040031), ResourceStrings.GetString(-96040238), ResourceStrings.GetString(-96041614), ResourceStrings.GetString(-96041520), ResourceStrings.GetString(-96041929)}
        For Each operationParameter As String In operationParameters
            ' Code 86 is passed for these five keys and for the six-code key in
            ' AddOperationParameters, so six keys carry it.
            Settings.registerOperation(operationParameter, 86)
        Next

    End Sub

    ''' <summary>
    ''' All four keys are in the AgencyHubImport section and are linked only to code 32, one of the
    ''' eight codes used in AddAgencyHubParameters.
    ''' </summary>
    Private Sub AddCleanupParameters()

        ' Each key is added and registered before the next key is added. If either call throws,
        ' the later keys in this method are never added. All four keys start empty.
        Settings.addParameter(ResourceStrings.GetString(-96041827), ResourceStrings.GetString(-96041104), String.Empty, ResourceStrings.GetString(-96041111), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96041827), 32)

        Settings.addParameter(ResourceStrings.GetString(-96041181), ResourceStrings.GetString(-96041215), String.Empty, ResourceStrings.GetString(-96040986), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96041181), 32)

        Settings.addParameter(ResourceStrings.GetString(-96041034), ResourceStrings.GetString(-96041041), String.Empty, ResourceStrings.GetString(-96041355), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96041034), 32)

        Settings.addParameter(ResourceStrings.GetString(-96041440), ResourceStrings.GetString(-96041449), String.Empty, ResourceStrings.GetString(-96041459), Settings.ParameterType.String, True, False, Settings.SettingsSection.AgencyHubImport, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96041440), 32)

    End Sub

    ''' <summary>
    ''' Four keys are linked to code 99. Two of their defaults are built from the settings database
    ''' path at registration time.
    ''' </summary>
    Private Sub AddSmtpParameters()

        ' Code 99 appears only in this method. This Integer's default string is shared with the
        ' six-code key in AddOperationParameters.
        Settings.addParameter(ResourceStrings.GetString(-96041274), ResourceStrings.GetString(-96041310), ResourceStrings.GetString(-95962809), ResourceStrings.GetString(-96041343), Settings.ParameterType.Integer, True, False, Settings.SettingsSection.SMTP, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96041274), 99)

        ' Like the next entry, the default is the settings database path with fixed text appended,
        ' fixed when registration runs.
        Settings.addParameter(ResourceStrings.GetString(-96042723), ResourceStrings.GetString(-96042505), AppState.settingsDatabase & ResourceStrings.GetString(-96042545), ResourceStrings.GetString(-96042587), Settings.ParameterType.String, True, False, Settings.SettingsSection.SMTP, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96042723), 99)

        Settings.addParameter(ResourceStrings.GetString(-96042917), ResourceStrings.GetString(-96042954), AppState.settingsDatabase & ResourceStrings.GetString(-96042998), ResourceStrings.GetString(-96042783), Settings.ParameterType.String, True, False, Settings.SettingsSection.SMTP, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96042917), 99)

        ' This default string is also the default of the first key in AddMigrationParameters, the
        ' third key in AddSharedServerParameters and the second key in
        ' AddFinalProcessingParameters.
        Settings.addParameter(ResourceStrings.GetString(-96042854), ResourceStrings.GetString(-96042142), ResourceStrings.GetString(-96042191), ResourceStrings.GetString(-96042201), Settings.ParameterType.String, True, False, Settings.SettingsSection.SMTP, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96042854), 99)

    End Sub

    ''' <summary>
    ''' Five Udf-section keys are linked to code 106.
    ''' </summary>
    Private Sub AddUdfParameters()

        ' This holds the five Udf keys, listed in the order they were added, for the code-106
        ' loop.
        Dim operationParameters As List(Of String)

        ' The first, third and fourth defaults here are the same resource strings as the second,
        ' third and fourth defaults in AddHubImportStatusParameters. As there, the last key starts
        ' empty and passes True as the ninth argument.
        Settings.addParameter(ResourceStrings.GetString(-96042063), ResourceStrings.GetString(-96042086), ResourceStrings.GetString(-96040301), ResourceStrings.GetString(-96042396), Settings.ParameterType.String, True, False, Settings.SettingsSection.Udf, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96042469), ResourceStrings.GetString(-96042246), ResourceStrings.GetString(-96042290), ResourceStrings.GetString(-96042311), Settings.ParameterType.String, True, False, Settings.SettingsSection.Udf, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96035504), ResourceStrings.GetString(-96035529), ResourceStrings.GetString(-96041649), ResourceStrings.GetString(-96035553), Settings.ParameterType.String, True, False, Settings.SettingsSection.Udf, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96035402), ResourceStrings.GetString(-96035455), ResourceStrings.GetString(-96039234), ResourceStrings.GetString(-96035754), Settings.ParameterType.String, True, False, Settings.SettingsSection.Udf, False, String.Empty, Nothing)

        Settings.addParameter(ResourceStrings.GetString(-96035829), ResourceStrings.GetString(-96035626), String.Empty, ResourceStrings.GetString(-96035669), Settings.ParameterType.String, True, False, Settings.SettingsSection.Udf, True, String.Empty, Nothing)

        operationParameters = New List(Of String) From {ResourceStrings.GetString(-96042063), ResourceStrings.GetString(-96042469), ResourceStrings.GetString(-96035504), ResourceStrings.GetString(-96035402), ResourceStrings.GetString(-96035829)}
        For Each operationParameter As String In operationParameters
            ' Code 106 is passed only in this loop, once for each of the five keys.
            Settings.registerOperation(operationParameter, 106)
        Next

    End Sub

    ''' <summary>
    ''' One unsuffixed key comes first, then 9 keys for each of 60 slots, which makes 541
    ''' parameters, all linked to code 109.
    ''' </summary>
    Private Sub AddStagedImportParameters()

        ' The options and default match the per-slot parameter in AddOperationParameters that uses
        ' the same two-item list.
        Settings.addParameter(ResourceStrings.GetString(-96034977), ResourceStrings.GetString(-96035011), ResourceStrings.GetString(-96058532), ResourceStrings.GetString(-96035043), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96058532), ResourceStrings.GetString(-96058429)})
        ' Code 109 appears only in this method. This key passes False as both the sixth and
        ' seventh arguments, unlike the per-slot parameter in AddOperationParameters that uses the
        ' same options, which passes True then False.
        Settings.registerOperation(ResourceStrings.GetString(-96034977), 109)

        ' Each pass alternates addParameter and registerOperation. Every registration therefore
        ' uses the same suffixed key string that was just added, so each slot's keys are
        ' registered as soon as they exist.
        For index As Integer = 0 To 59

            ' The suffix rule is the same as in the other slot loops. For index 12, the keys end
            ' with the separator and "12", while the labels show 13.
            Dim parameterSuffix As String = ResourceStrings.GetString(-95969953) & index.ToString()
            If index = 0 Then
                parameterSuffix = String.Empty
            End If

            ' Both the label and the description include index + 1, so slot 0 reads as 1 in each.
            Settings.addParameter(ResourceStrings.GetString(-96034920) & parameterSuffix, ResourceStrings.GetString(-96034929) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96035222) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            ' The registered key has to be built exactly like the added key, base string plus
            ' suffix. Without the suffix, slot 0's key would be passed on every pass instead of
            ' each slot's own key.
            Settings.registerOperation(ResourceStrings.GetString(-96034920) & parameterSuffix, 109)

            ' The next several entries repeat one shape: an empty default, a label and description
            ' that each carry index + 1 between two fixed texts, and the shorter argument list
            ' without the handler argument.
            Settings.addParameter(ResourceStrings.GetString(-96035267) & parameterSuffix, ResourceStrings.GetString(-96035304) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96035081) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96035267) & parameterSuffix, 109)

            ' The description's closing text is the same resource string used after the slot
            ' number in the per-slot label in AddLegacyDatabaseParameters.
            Settings.addParameter(ResourceStrings.GetString(-96035122) & parameterSuffix, ResourceStrings.GetString(-96035160) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96035194) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96035122) & parameterSuffix, 109)

            Settings.addParameter(ResourceStrings.GetString(-96036516) & parameterSuffix, ResourceStrings.GetString(-96036553) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96036586) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96036516) & parameterSuffix, 109)

            Settings.addParameter(ResourceStrings.GetString(-96036371) & parameterSuffix, ResourceStrings.GetString(-96036405) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96036434) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96036371) & parameterSuffix, 109)

            ' The default is the second entry of the two-item list. The list-backed entry that
            ' follows has its default in the same position.
            Settings.addParameter(ResourceStrings.GetString(-96036781) & parameterSuffix, ResourceStrings.GetString(-96036785) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96036842), ResourceStrings.GetString(-96036858) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96036643), ResourceStrings.GetString(-96036842)})
            Settings.registerOperation(ResourceStrings.GetString(-96036781) & parameterSuffix, 109)

            Settings.addParameter(ResourceStrings.GetString(-96036664) & parameterSuffix, ResourceStrings.GetString(-96036700) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96036725), ResourceStrings.GetString(-96035973) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96036046), ResourceStrings.GetString(-96036725)})
            Settings.registerOperation(ResourceStrings.GetString(-96036664) & parameterSuffix, 109)

            ' This returns to the plain shape, with an empty default and no options, for the last
            ' two keys of each pass.
            Settings.addParameter(ResourceStrings.GetString(-96036035) & parameterSuffix, ResourceStrings.GetString(-96036076) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96035854) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96036035) & parameterSuffix, 109)

            Settings.addParameter(ResourceStrings.GetString(-96035904) & parameterSuffix, ResourceStrings.GetString(-96035913) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96035947) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.registerOperation(ResourceStrings.GetString(-96035904) & parameterSuffix, 109)

        Next index

    End Sub

    ''' <summary>
    ''' There are 12 Integer and String parameters per slot, and 60 slots make 720 entries. None of
    ''' them is passed to registerOperation in this method.
    ''' </summary>
    Private Sub AddBackupParameters()

        ' Each slot's twelve entries use the shorter argument list and pass False for both the
        ' sixth and seventh arguments. That matches the staged import loop before this one.
        For index As Integer = 0 To 59

            Dim parameterSuffix As String = ResourceStrings.GetString(-95969953) & index.ToString()
            If index = 0 Then
                parameterSuffix = String.Empty
            End If

            ' The label and the description both embed index + 1, so slot 0 is shown as 1. With
            ' the 0 To 59 bound, the numbers shown run from 1 to 60.
            Settings.addParameter(ResourceStrings.GetString(-96036246) & parameterSuffix, ResourceStrings.GetString(-96036282) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96036313), ResourceStrings.GetString(-96036336) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96036142) & parameterSuffix, ResourceStrings.GetString(-96036146) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96036177), ResourceStrings.GetString(-96036200) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96037542) & parameterSuffix, ResourceStrings.GetString(-96037578) & CStr(index + 2) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96037609), ResourceStrings.GetString(-96037632) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            ' This Integer and the next share one default string with the six-code key in
            ' AddOperationParameters and with the first Smtp key.
            Settings.addParameter(ResourceStrings.GetString(-96037438) & parameterSuffix, ResourceStrings.GetString(-96037442) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-95962809), ResourceStrings.GetString(-96037473) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96037823) & parameterSuffix, ResourceStrings.GetString(-96037827) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-95962809), ResourceStrings.GetString(-96037858) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            ' Of the six Strings that start here, only the third has a non-empty default. The rest
            ' start empty in every slot.
            Settings.addParameter(ResourceStrings.GetString(-96037696) & parameterSuffix, ResourceStrings.GetString(-96037739) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96037036) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96036878) & parameterSuffix, ResourceStrings.GetString(-96036913) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96037257) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96037346) & parameterSuffix, ResourceStrings.GetString(-96037137) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96037209), ResourceStrings.GetString(-96037226) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96038620) & parameterSuffix, ResourceStrings.GetString(-96038403) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96038466) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96038833) & parameterSuffix, ResourceStrings.GetString(-96038911) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96038717) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            Settings.addParameter(ResourceStrings.GetString(-96038053) & parameterSuffix, ResourceStrings.GetString(-96038123) & CStr(index + 1) & ResourceStrings.GetString(-96002059), String.Empty, ResourceStrings.GetString(-96037952) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty)
            ' The options and default are the same three-item list used by the per-slot parameter
            ' in AddOperationParameters.
            Settings.addParameter(ResourceStrings.GetString(-96038309) & parameterSuffix, ResourceStrings.GetString(-96038346) & CStr(index + 1) & ResourceStrings.GetString(-96002059), ResourceStrings.GetString(-96054731), ResourceStrings.GetString(-96038393) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String) From {ResourceStrings.GetString(-96054731), ResourceStrings.GetString(-96054591), ResourceStrings.GetString(-96054606)})

        Next index

    End Sub

    ''' <summary>
    ''' Every parameter here is linked to code 124, the per-slot keys included.
    ''' </summary>
    Private Sub AddMigrationParameters()

        ' This is filled once, just before the last parameter in this method, with the JSON text
        ' used as that parameter's default.
        Dim emptyMappings As String

        ' Its label and default are the same resource strings as those of the third key in
        ' AddSharedServerParameters, but the two keys are different strings.
        Settings.addParameter(ResourceStrings.GetString(-96038228), ResourceStrings.GetString(-96038265), ResourceStrings.GetString(-96042191), ResourceStrings.GetString(-96031403), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96038228), 124)

        ' The suffix appears three times per pass: in the added key, in the registered key and at
        ' the end of the default. For slot 3, all three end with the separator and "3".
        For index As Integer = 0 To 59

            Dim parameterSuffix As String = ResourceStrings.GetString(-95969953) & index.ToString()
            If index = 0 Then
                parameterSuffix = String.Empty
            End If

            ' The default joins AppState.applicationFolder, fixed text and the slot suffix, so
            ' each slot gets its own default. Slot 0's default has no suffix, and slot 3's ends
            ' with the separator and "3". The label uses index + 1.
            Settings.addParameter(ResourceStrings.GetString(-96031248) & parameterSuffix, ResourceStrings.GetString(-96031233) & CStr(index + 1) & ResourceStrings.GetString(-96002059), AppState.applicationFolder & ResourceStrings.GetString(-96031286) & parameterSuffix, ResourceStrings.GetString(-96031322) & CStr(index + 1) & ResourceStrings.GetString(-96003004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
            Settings.registerOperation(ResourceStrings.GetString(-96031248) & parameterSuffix, 124)

        Next index

        ' From here to the end of the method, each parameter is added and then registered under
        ' code 124 straight away.
        Settings.addParameter(ResourceStrings.GetString(-96031673), ResourceStrings.GetString(-96031709), ResourceStrings.GetString(-96031735), ResourceStrings.GetString(-96031500), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96031673), 124)

        Settings.addParameter(ResourceStrings.GetString(-96031546), ResourceStrings.GetString(-96031570), ResourceStrings.GetString(-96030864), ResourceStrings.GetString(-96030872), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96031546), 124)

        Settings.addParameter(ResourceStrings.GetString(-96030917), ResourceStrings.GetString(-96030972), ResourceStrings.GetString(-96030738), ResourceStrings.GetString(-96030780), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030917), 124)

        Settings.addParameter(ResourceStrings.GetString(-96030817), ResourceStrings.GetString(-96031131), ResourceStrings.GetString(-96031158), ResourceStrings.GetString(-96031200), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030817), 124)

        Settings.addParameter(ResourceStrings.GetString(-96030991), ResourceStrings.GetString(-96030995), ResourceStrings.GetString(-96031053), ResourceStrings.GetString(-96031042), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030991), 124)

        Settings.addParameter(ResourceStrings.GetString(-96032400), ResourceStrings.GetString(-96032401), ResourceStrings.GetString(-96032435), ResourceStrings.GetString(-96032452), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032400), 124)

        ' This default string is also the default and first option of the list-backed String
        ' further down in this method.
        Settings.addParameter(ResourceStrings.GetString(-96032506), ResourceStrings.GetString(-96032281), ResourceStrings.GetString(-95976439), ResourceStrings.GetString(-96032314), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032506), 124)

        Settings.addParameter(ResourceStrings.GetString(-96032367), ResourceStrings.GetString(-96032656), ResourceStrings.GetString(-96032659), ResourceStrings.GetString(-96032677), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032367), 124)

        Settings.addParameter(ResourceStrings.GetString(-96032732), ResourceStrings.GetString(-96032763), ResourceStrings.GetString(-96032539), ResourceStrings.GetString(-96032554), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032732), 124)

        Settings.addParameter(ResourceStrings.GetString(-96032606), ResourceStrings.GetString(-96032639), ResourceStrings.GetString(-95964774), ResourceStrings.GetString(-96031873), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032606), 124)

        Settings.addParameter(ResourceStrings.GetString(-96031927), ResourceStrings.GetString(-96031958), ResourceStrings.GetString(-96031990), ResourceStrings.GetString(-96031749), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96031927), 124)

        Settings.addParameter(ResourceStrings.GetString(-96031801), ResourceStrings.GetString(-96031829), ResourceStrings.GetString(-96031858), ResourceStrings.GetString(-96032158), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96031801), 124)

        ' This default string is the second option in that same list-backed String further down.
        Settings.addParameter(ResourceStrings.GetString(-96032207), ResourceStrings.GetString(-96032233), ResourceStrings.GetString(-96032004), ResourceStrings.GetString(-96032046), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032207), 124)

        Settings.addParameter(ResourceStrings.GetString(-96032093), ResourceStrings.GetString(-96032125), ResourceStrings.GetString(-96033439), ResourceStrings.GetString(-96033455), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96032093), 124)

        Settings.addParameter(ResourceStrings.GetString(-96033477), ResourceStrings.GetString(-96033506), ResourceStrings.GetString(-96033312), ResourceStrings.GetString(-96033325), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033477), 124)

        Settings.addParameter(ResourceStrings.GetString(-96033365), ResourceStrings.GetString(-96033393), ResourceStrings.GetString(-96033682), ResourceStrings.GetString(-96033725), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033365), 124)

        Settings.addParameter(ResourceStrings.GetString(-96033768), ResourceStrings.GetString(-96033539), ResourceStrings.GetString(-96033598), ResourceStrings.GetString(-96033616), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033768), 124)

        Settings.addParameter(ResourceStrings.GetString(-96033663), ResourceStrings.GetString(-96032913), ResourceStrings.GetString(-96032967), ResourceStrings.GetString(-96033004), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033663), 124)

        ' The key this entry is tied to is added further down in this method, not above it. The
        ' value in the tie is a different string from the one most ties in this module use.
        Settings.addParameter(ResourceStrings.GetString(-96032833), ResourceStrings.GetString(-96032891), ResourceStrings.GetString(-96033199), ResourceStrings.GetString(-96033191), Settings.ParameterType.Integer, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96033253)}, New String() {ResourceStrings.GetString(-96062993)})
        Settings.registerOperation(ResourceStrings.GetString(-96032833), 124)

        Settings.addParameter(ResourceStrings.GetString(-96033050), ResourceStrings.GetString(-96033081), String.Empty, ResourceStrings.GetString(-96033111), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033050), 124)

        ' This String starts empty, like the one above it, and both use the longer argument list
        ' with a handler argument of Nothing.
        Settings.addParameter(ResourceStrings.GetString(-96034505), ResourceStrings.GetString(-96034532), String.Empty, ResourceStrings.GetString(-96034335), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96034505), 124)

        ' These two Booleans use the shorter argument list and the same default string as the
        ' first Boolean in each slot group in AddLegacyDatabaseParameters.
        Settings.addParameter(ResourceStrings.GetString(-96034418), ResourceStrings.GetString(-96034710), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96034756), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty)
        Settings.registerOperation(ResourceStrings.GetString(-96034418), 124)

        Settings.addParameter(ResourceStrings.GetString(-96034634), ResourceStrings.GetString(-96034672), ResourceStrings.GetString(-96063113), ResourceStrings.GetString(-96033946), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty)
        Settings.registerOperation(ResourceStrings.GetString(-96034634), 124)

        ' The list is built from an array, and its first entry is also the default.
        Settings.addParameter(ResourceStrings.GetString(-96033868), ResourceStrings.GetString(-96033891), ResourceStrings.GetString(-96034179), ResourceStrings.GetString(-96034240), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String)(New String() {ResourceStrings.GetString(-96034179), ResourceStrings.GetString(-96034060), ResourceStrings.GetString(-96034070), ResourceStrings.GetString(-96034081)}))
        Settings.registerOperation(ResourceStrings.GetString(-96033868), 124)

        ' Of the five Booleans starting here, all but the third default to the same string. The
        ' third uses the default that most ties in this module pass as their value, and it is the
        ' key that the Integer further up is tied to.
        Settings.addParameter(ResourceStrings.GetString(-96034142), ResourceStrings.GetString(-96034163), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96027282), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96034142), 124)

        Settings.addParameter(ResourceStrings.GetString(-96027385), ResourceStrings.GetString(-96027157), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96027191), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96027385), 124)

        ' This key string is the same resource string named in the tie of the Integer further up,
        ' so a change to one must be made to both.
        Settings.addParameter(ResourceStrings.GetString(-96033253), ResourceStrings.GetString(-96027618), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96027409), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96033253), 124)

        Settings.addParameter(ResourceStrings.GetString(-96027489), ResourceStrings.GetString(-96026757), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96026815), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96027489), 124)

        ' This is the Boolean that the next String is tied to. Its default differs from the value
        ' that String's tie names.
        Settings.addParameter(ResourceStrings.GetString(-96026658), ResourceStrings.GetString(-96026692), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96026745), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96026658), 124)

        ' This entry is tied to the Boolean added just above.
        Settings.addParameter(ResourceStrings.GetString(-96027132), ResourceStrings.GetString(-96026902), ResourceStrings.GetString(-96026952), ResourceStrings.GetString(-96026985), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, Nothing, New String() {ResourceStrings.GetString(-96026658)}, New String() {ResourceStrings.GetString(-96063098)})
        Settings.registerOperation(ResourceStrings.GetString(-96027132), 124)

        Settings.addParameter(ResourceStrings.GetString(-96028366), ResourceStrings.GetString(-96028374), ResourceStrings.GetString(-95976439), ResourceStrings.GetString(-96028411), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing, New List(Of String)(New String() {ResourceStrings.GetString(-95976439), ResourceStrings.GetString(-96032004), ResourceStrings.GetString(-96028198), ResourceStrings.GetString(-96028255)}))
        Settings.registerOperation(ResourceStrings.GetString(-96028366), 124)

        Settings.addParameter(ResourceStrings.GetString(-96028274), ResourceStrings.GetString(-96028566), ResourceStrings.GetString(-96028598), ResourceStrings.GetString(-96028640), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028274), 124)

        ' The three Booleans starting here share one default string, and none of them is named by
        ' any tie.
        Settings.addParameter(ResourceStrings.GetString(-96027795), ResourceStrings.GetString(-96027856), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96027858), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96027795), 124)

        Settings.addParameter(ResourceStrings.GetString(-96027690), ResourceStrings.GetString(-96027721), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96027753), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96027690), 124)

        Settings.addParameter(ResourceStrings.GetString(-96028067), ResourceStrings.GetString(-96028105), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96028133), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028067), 124)

        Settings.addParameter(ResourceStrings.GetString(-96028008), ResourceStrings.GetString(-96029323), ResourceStrings.GetString(-96029364), ResourceStrings.GetString(-96029406), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028008), 124)

        ' The default is an empty nested dictionary serialized with the application's own
        ' serializer settings, so it has the same JSON shape as stored mappings. Reading it back
        ' as that type yields an empty dictionary, not null.
        emptyMappings = JsonConvert.SerializeObject(New Dictionary(Of String, Dictionary(Of String, String)), AppState.jsonSerializerSettings)
        ' This is the only call in this method that passes True in the seventh argument.
        Settings.addParameter(ResourceStrings.GetString(-95964687), ResourceStrings.GetString(-96029206), emptyMappings, ResourceStrings.GetString(-96029217), Settings.ParameterType.String, False, True, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        ' Code 124 is passed for every parameter in this method, including the per-slot keys, so
        ' it ends up on 98 keys.
        Settings.registerOperation(ResourceStrings.GetString(-95964687), 124)

    End Sub

    ''' <summary>
    ''' Six keys are linked to code 125. The first default is built from AppState.applicationFolder
    ''' at registration time.
    ''' </summary>
    Private Sub AddSharedServerParameters()

        ' Code 125 is shared with the six-code key in AddOperationParameters, so seven keys carry
        ' it. This default is built once, when this call runs.
        Settings.addParameter(ResourceStrings.GetString(-96029252), ResourceStrings.GetString(-96029265), AppState.applicationFolder & ResourceStrings.GetString(-96029301), ResourceStrings.GetString(-96029612), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96029252), 125)

        ' This Boolean is the only non-String entry in this method. Like the others here, it
        ' passes False for both the sixth and seventh arguments.
        Settings.addParameter(ResourceStrings.GetString(-96029666), ResourceStrings.GetString(-96029448), ResourceStrings.GetString(-96062993), ResourceStrings.GetString(-96029487), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96029666), 125)

        Settings.addParameter(ResourceStrings.GetString(-96028841), ResourceStrings.GetString(-96038265), ResourceStrings.GetString(-96042191), ResourceStrings.GetString(-96028870), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028841), 125)

        Settings.addParameter(ResourceStrings.GetString(-96028699), ResourceStrings.GetString(-96028710), ResourceStrings.GetString(-96028743), ResourceStrings.GetString(-96028759), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028699), 125)

        Settings.addParameter(ResourceStrings.GetString(-96029082), ResourceStrings.GetString(-96029094), ResourceStrings.GetString(-96029125), ResourceStrings.GetString(-96029139), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96029082), 125)

        ' The last key here starts empty, as the last key does in several of the smaller helpers.
        Settings.addParameter(ResourceStrings.GetString(-96028948), ResourceStrings.GetString(-96028989), String.Empty, ResourceStrings.GetString(-96028994), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96028948), 125)

    End Sub

    ''' <summary>
    ''' Four keys are linked to code 128.
    ''' </summary>
    Private Sub AddFinalProcessingParameters()

        ' Code 128 appears only in this method. This default is the same resource string as that
        ' of the first Integer in the ExportCriteria section of AddGeneralParameters, but this key
        ' is typed String.
        Settings.addParameter(ResourceStrings.GetString(-96030416), ResourceStrings.GetString(-96030447), ResourceStrings.GetString(-96062223), ResourceStrings.GetString(-96030214), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030416), 128)

        Settings.addParameter(ResourceStrings.GetString(-96030244), ResourceStrings.GetString(-96030275), ResourceStrings.GetString(-96042191), ResourceStrings.GetString(-96030333), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030244), 128)

        ' This Boolean's default is the value that most ties in this module pass, but no tie names
        ' this key.
        Settings.addParameter(ResourceStrings.GetString(-96030648), ResourceStrings.GetString(-96030684), ResourceStrings.GetString(-96063098), ResourceStrings.GetString(-96030700), Settings.ParameterType.Boolean, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030648), 128)

        ' This default string is shared with several Integers elsewhere, but this key is typed
        ' String. The table is therefore complete once this call returns to RegisterAllSettings.
        Settings.addParameter(ResourceStrings.GetString(-96030542), ResourceStrings.GetString(-96030570), ResourceStrings.GetString(-96051921), ResourceStrings.GetString(-96029847), Settings.ParameterType.String, False, False, Settings.SettingsSection.Operations, False, String.Empty, Nothing)
        Settings.registerOperation(ResourceStrings.GetString(-96030542), 128)

    End Sub

End Module
