Imports AdvantageCommonCode
Imports Newtonsoft.Json

''' <summary>
''' Builds the settings for one service instance at startup. InitializeSettings creates an empty
''' store, calls RegisterAllParameters, passes instanceNumber to the porting step, loads values and
''' finally turns one stored number into the application log threshold. RegisterAllParameters swaps
''' in a new parameter dictionary and then runs sixteen add* methods, which between them make 5229
''' Settings.addParameter calls and 740 Settings.registerOperation calls; keys, labels and most
''' defaults come from StringTable ids. Five of those methods repeat one block for indexes 0 to 59,
''' giving index 0 the bare key and the others a separator plus the index. Some parameters name
''' another key through a one-element key array or a trailing key string, and these links are only
''' shared string ids, so both ends must change together.
''' </summary>
Friend Module SettingsBootstrap

    ''' <summary>
    ''' Builds the settings for one service instance in a fixed order: create the store, register
    ''' every parameter, port older settings files, load the values, then apply the log level. Any
    ''' exception in these steps is logged and rethrown, so a failed start surfaces to the caller.
    ''' </summary>
    Friend Sub InitializeSettings(ByVal instanceNumber As Integer)
        ' One handler covers all five steps, so the first failure skips every later one. For
        ' example, an exception from RegisterAllParameters means
        ' ensureSettingsHaveBeenPortedFromFile, loadSettings and the threshold assignment never
        ' run. JsonSettings.ApplicationLogThreshold then keeps whatever value it held before
        ' InitializeSettings was called.
        Try

            ' Creates the store before any parameter exists. The last two arguments must match
            ' those given to ensureSettingsHaveBeenPortedFromFile below. The first string differs
            ' between the two calls: -54052767 here, -54052770 there. Both calls also use
            ' JsonSettings.programDataPath, which addCommonSettings uses as a default.
            Settings.createEmptySettingsDatabaseInstance(JsonSettings.programDataPath, StringTable.GetString(-54052767),
                                                         StringTable.GetString(-54058528), StringTable.GetString(-54272705))

            ' Takes no argument, so the key set does not depend on instanceNumber. A service
            ' started as any instance number still registers all 60 per-index copies of every
            ' per-index parameter, from the bare index-0 keys through the index-59 ones, along
            ' with all the shared keys.
            RegisterAllParameters()

            ' Runs after RegisterAllParameters and before loadSettings. This order means the full
            ' parameter set is in place when older files are ported, and the ported values exist
            ' before loading. This is the only step that receives instanceNumber.
            Settings.ensureSettingsHaveBeenPortedFromFile(JsonSettings.programDataPath, StringTable.GetString(-54052770),
                                                          StringTable.GetString(-54058528), StringTable.GetString(-54272705),
                                                          instanceNumber)

            ' The single argument is Nothing. If this call throws, control goes to the Catch block
            ' before the assignment below, so the log threshold is never set after a failed load.
            ' It keeps the value it had before this sub ran.
            Settings.loadSettings(Nothing)

            ' The key read here is the one addCommonSettings registers as an Integer with a
            ' five-entry choice list. It is read only after loadSettings, so whatever loadSettings
            ' put into the store is what gets converted. CType from a number to an Enum does not
            ' check the range, so a stored number with no matching EventLogWriter.LogLevel member
            ' becomes an unnamed level rather than an error here.
            JsonSettings.ApplicationLogThreshold = CType(Settings.getNumericValue(StringTable.GetString(-54052798)), EventLogWriter.LogLevel)
        Catch ex As Exception
            ' Writes the message and then the stack trace as one Error entry with event id 40100.
            ' The two trailing arguments are zero. Logging happens before the rethrow, so the
            ' entry exists even if the caller does not catch.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54052689) &
                     ex.Message & StringTable.GetString(-54354758) &
                     ex.StackTrace, 40100, 0, 0)
            ' A bare Throw rethrows the same exception and keeps its original stack trace, so the
            ' caller still sees the failure. Steps that finished before the fault, such as an
            ' already created store or registered parameters, are not undone here.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Defines every parameter the service knows, in one pass over the add* methods. Together with
    ''' the per-instance loops this adds several thousand keys.
    ''' </summary>
    Friend Sub RegisterAllParameters()
        ' Installs a fresh, empty dictionary before any addParameter call. In this run, parameters
        ' come only from the add* calls below.
        Settings.setParameters(New Dictionary(Of String, Settings.Parameter))

        ' No key array or trailing key string names a parameter from a different add* method.
        ' Reordering these calls therefore never moves such a reference away from its target's
        ' group. The references inside each method still have their own order.
        addCommonSettings()
        ' Adds the per-index service parameters: fifteen addParameter calls on each of the 60
        ' passes, 900 in all. None of them is passed to registerOperation, so this group adds no
        ' operation links.
        addServiceInstanceSettings()
        ' Adds 48 parameters for each of the 60 indexes plus ten unsuffixed keys, 2890 in all.
        ' Only the ten unsuffixed keys reach registerOperation, through 16 calls that use
        ' operation numbers 48, 42, 53, 54, 114, 125, 23, 74, 73 and 86.
        addSyncTemplateSettings()
        ' Adds 20 parameters. Only the two Integers at -54407193 and -54407218 get operations,
        ' each receiving 23, 34, 48 and 110.
        addNotificationSettings()
        ' Adds five keys and ties each one to the same eight operation numbers, 40
        ' registerOperation calls in all.
        addBusyCriteriaSettings()
        ' Adds four keys, all under operation 32. The call just above already tied its five keys
        ' to 32, so that number ends with nine keys.
        addBusyDialerSettings()
        ' Adds eight parameters. Five are tied to operation 60 or 84, and the other three to none.
        addScheduleSettings()
        ' Adds four keys under operation 84. Together with the four that addScheduleSettings tied
        ' to 84 just before, that number holds eight keys.
        addServerTargetSettings()
        ' Adds five keys under operation 86. The sixth key for 86, -54307438, was registered
        ' earlier by addSyncTemplateSettings.
        addServerCredentialSettings()
        ' Adds four keys under operation 99, the only keys in this file with that number.
        addServerOpsSettings()
        ' Adds five keys under operation 106, the only keys in this file with that number.
        addServerLeadsSettings()
        ' Adds 541 keys: one shared key plus nine per index. Every one of them is tied to
        ' operation 109, and no other method uses that number.
        addRadDialerSettings()
        ' Adds 720 per-index keys, twelve per pass, none of them tied to an operation.
        addCetoSettings()
        ' Adds 98 keys: one before the index loop, 60 inside it and 37 after it. Each is tied to
        ' operation 124, and no other method uses that number.
        addCtiSettings()
        ' Adds six keys under operation 125. That number already holds the -54307438 key from
        ' addSyncTemplateSettings, so it ends with seven.
        addCloudSettings()
        ' This is the last group: four keys under operation 128, which is used nowhere else.
        ' Nothing is registered after these four.
        addDebugSettings()

    End Sub

    ''' <summary>
    ''' Adds 15 shared parameters with no instance suffix. None is tied to an operation. The
    ''' log-level key read by InitializeSettings is among them.
    ''' </summary>
    Private Sub addCommonSettings()
        ' First of three FolderPath parameters in this method. Its default is the value
        ' JsonSettings.programDataPath has when this line runs. Because a String argument is
        ' passed as its current value, reassigning the property later does not change what was
        ' already handed to addParameter.
        Settings.addParameter(StringTable.GetString(-54407179), StringTable.GetString(-54052621), JsonSettings.programDataPath, StringTable.GetString(-54052635),
                              Settings.ParameterType.FolderPath, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' Same default and type as the parameter above, but filed under Ios_Push_Signature. It is
        ' the only parameter in this file in that section.
        Settings.addParameter(StringTable.GetString(-54360876), StringTable.GetString(-54053076), JsonSettings.programDataPath, StringTable.GetString(-54053109),
                              Settings.ParameterType.FolderPath, True, False, Settings.SettingsSection.Ios_Push_Signature, False, String.Empty, Nothing, Nothing)
        ' The default is JsonSettings.programDataPath followed by a fixed string. It therefore follows
        ' whatever cab holds at registration time, the same value InitializeSettings passes to the
        ' create and port calls.
        Settings.addParameter(StringTable.GetString(-54405914), StringTable.GetString(-54053025), JsonSettings.programDataPath & StringTable.GetString(-54052929), StringTable.GetString(-54052950),
                              Settings.ParameterType.FolderPath, True, False, Settings.SettingsSection.FolderLocations, False, String.Empty, Nothing, Nothing)
        ' Integer in FolderLocations with default id -54053371. The same id is the default of the
        ' per-index -54381990 Integer in addSyncTemplateSettings and of the first String in
        ' addDebugSettings. Changing that string-table entry therefore moves all three defaults at
        ' once, across two different parameter types.
        Settings.addParameter(StringTable.GetString(-54052902), StringTable.GetString(-54053316), StringTable.GetString(-54053371), StringTable.GetString(-54053251),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.FolderLocations, False, String.Empty, Nothing, Nothing)
        ' The second FolderLocations Integer. With the FolderPath and the Integer above it,
        ' FolderLocations holds three parameters in the whole file, all of them from this method.
        Settings.addParameter(StringTable.GetString(-54443907), StringTable.GetString(-54053229), StringTable.GetString(-54053129), StringTable.GetString(-54053151),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.FolderLocations, False, String.Empty, Nothing, Nothing)
        ' The default, -54051426, is the second of the five choices, and a changed choice list
        ' should keep it among them. InitializeSettings reads this key back as a number and casts
        ' it to EventLogWriter.LogLevel.
        Settings.addParameter(StringTable.GetString(-54052798), StringTable.GetString(-54053590), StringTable.GetString(-54051426), StringTable.GetString(-54053628),
                              Settings.ParameterType.Integer, True, True, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing,
                              New List(Of String) From {StringTable.GetString(-54051422), StringTable.GetString(-54051426), StringTable.GetString(-54051445),
                                                        StringTable.GetString(-54051335), StringTable.GetString(-54051339)})
        ' CStr(False) gives "False" in Visual Basic. This is the only Bool in this file whose
        ' default does not come from the string table.
        Settings.addParameter(StringTable.GetString(-54361350), StringTable.GetString(-54053543), CStr(False), StringTable.GetString(-54053446),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' The only parameter in this method that passes False as its sixth argument. Elsewhere in
        ' the file, False appears there only in the rad dialer, CETO, CTI, cloud and debug groups,
        ' which pass it on every call.
        Settings.addParameter(StringTable.GetString(-54053412), StringTable.GetString(-54053841), StringTable.GetString(-54053881), StringTable.GetString(-54053769),
                              Settings.ParameterType.String, False, True, Settings.SettingsSection.Database, False, String.Empty, Nothing, Nothing)
        ' Bool in Database with default -54044302. That default id is shared with the -54504667,
        ' -54049333 and -54301120 Bools on every pass of addServiceInstanceSettings and with two
        ' Bools near the end of addCtiSettings.
        Settings.addParameter(StringTable.GetString(-54053708), StringTable.GetString(-54053758), StringTable.GetString(-54044302), StringTable.GetString(-54053671),
                              Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Database, False, String.Empty, Nothing, Nothing)
        ' Passes -54054124 as both the second and the fourth argument, so whatever text that id
        ' holds is used twice for this parameter.
        Settings.addParameter(StringTable.GetString(-54054103), StringTable.GetString(-54054124), StringTable.GetString(-54054059), StringTable.GetString(-54054124),
                              Settings.ParameterType.Bool, True, True, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' The only parameter in this method filed under ApiConnections. Its default is -54302385,
        ' the same id that all but one of the file's key arrays pair with their flag.
        Settings.addParameter(StringTable.GetString(-54054079), StringTable.GetString(-54053964), StringTable.GetString(-54302385), StringTable.GetString(-54053894),
                              Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        ' Same default id as the parameter above, but it sits in CommonGeneral and passes False in
        ' the seventh argument where the one above passes True.
        Settings.addParameter(StringTable.GetString(-54503715), StringTable.GetString(-54054348), StringTable.GetString(-54302385), StringTable.GetString(-54054392),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' Shares default -54053881 with the Database String at -54053412 above and with the first
        ' key of addServerTargetSettings.
        Settings.addParameter(StringTable.GetString(-54361295), StringTable.GetString(-54054230), StringTable.GetString(-54053881), StringTable.GetString(-54054272),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' Integer in CommonGeneral with default -54054195. No other parameter in this file uses
        ' that default id.
        Settings.addParameter(StringTable.GetString(-54361309), StringTable.GetString(-54054182), StringTable.GetString(-54054195), StringTable.GetString(-54054202),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' The only parameter in this method that passes True in the ninth argument. Across the
        ' whole file, every parameter that passes True there is a String.
        Settings.addParameter(StringTable.GetString(-54361325), StringTable.GetString(-54054633), StringTable.GetString(-54054543), StringTable.GetString(-54054558),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.CommonGeneral, True, String.Empty, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each pass makes fifteen addParameter calls, 900 in total. The calls form a Schedules block
    ''' of six, a Debugging block of four, an Email_Settings block of four and one ApiConnections
    ''' Integer. Every call except the EncryptedString one passes String.Empty in the tenth
    ''' argument.
    ''' </summary>
    Private Sub addServiceInstanceSettings()
        ' Adds the same 14 parameters for indexes 0 to 59, 840 parameters in all. None of them is
        ' passed to registerOperation. The same 0 To 59 range and suffix rule appear in
        ' addSyncTemplateSettings, addRadDialerSettings, addCetoSettings and addCtiSettings. Keys
        ' for one index only line up across these groups while all five stay the same.
        For i As Integer = 0 To 59
            ' Index 0 gets no suffix, so its keys are the bare base names, the same keys a lookup
            ' by base name alone would hit. Indexes 1 to 59 append GetString(-54312585) and the
            ' decimal index. For index 12 that is the base, then the separator, then "12".
            Dim suffix As String = StringTable.GetString(-54312585) & i.ToString()
            ' The suffix is built on every pass and then replaced for index 0. Index 0 therefore
            ' still calls GetString(-54312585) once and only discards the result; the keys come
            ' out the same as if the suffix were built only for i > 0.
            If i = 0 Then
                suffix = String.Empty
            End If

            ' This Bool, the -54049333 Bool and the -54301120 Bool all take default -54044302 and
            ' description -54054415. Each one heads its block in the pass: Schedules here, then
            ' Debugging, then Email_Settings.
            Settings.addParameter(StringTable.GetString(-54504667) & suffix, StringTable.GetString(-54054471), StringTable.GetString(-54044302), StringTable.GetString(-54054415),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Schedules, False, String.Empty, Nothing, Nothing)
            ' FolderPath with default -54054791. It is the first of two FolderPath parameters per
            ' pass; the other, at -54441276, sits in the Debugging block.
            Settings.addParameter(StringTable.GetString(-54343222) & suffix, StringTable.GetString(-54054441), StringTable.GetString(-54054791), StringTable.GetString(-54054843),
                                  Settings.ParameterType.FolderPath, True, False, Settings.SettingsSection.Schedules, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54040746) & suffix, StringTable.GetString(-54054695), StringTable.GetString(-54415427), StringTable.GetString(-54063303),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Schedules, False, String.Empty, Nothing, Nothing)
            ' Empty default with True in the ninth argument. The Schedules block pairs Strings
            ' this way: -54040746 with this one, and -54041108 with -54041152.
            Settings.addParameter(StringTable.GetString(-54040682) & suffix, StringTable.GetString(-54063340), String.Empty, StringTable.GetString(-54063244),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Schedules, True, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54041108) & suffix, StringTable.GetString(-54063295), StringTable.GetString(-54063214), StringTable.GetString(-54063217),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Schedules, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54041152) & suffix, StringTable.GetString(-54063161), String.Empty, StringTable.GetString(-54063608),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Schedules, True, String.Empty, Nothing, Nothing)
            ' Heads the Debugging block. Its only differences from the Schedules Bool at -54504667
            ' are the key, the label and the section.
            Settings.addParameter(StringTable.GetString(-54049333) & suffix, StringTable.GetString(-54063524), StringTable.GetString(-54044302), StringTable.GetString(-54054415),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Debugging, False, String.Empty, Nothing, Nothing)
            ' FolderPath with default -54063419, the Debugging counterpart of the -54343222 path
            ' in the Schedules block.
            Settings.addParameter(StringTable.GetString(-54441276) & suffix, StringTable.GetString(-54063470), StringTable.GetString(-54063419), StringTable.GetString(-54063861),
                                  Settings.ParameterType.FolderPath, True, False, Settings.SettingsSection.Debugging, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54441700) & suffix, StringTable.GetString(-54063700), StringTable.GetString(-54474697), StringTable.GetString(-54063731),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Debugging, False, String.Empty, Nothing, Nothing)
            ' Empty default and True in the ninth argument. It plays the same role in the
            ' Debugging block as -54040682 and -54041152 do in the Schedules block.
            Settings.addParameter(StringTable.GetString(-54441602) & suffix, StringTable.GetString(-54063655), String.Empty, StringTable.GetString(-54063674),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Debugging, True, String.Empty, Nothing, Nothing)
            ' Heads the Email_Settings block. The next parameter is the one that carries the event
            ' handler.
            Settings.addParameter(StringTable.GetString(-54301120) & suffix, StringTable.GetString(-54064112), StringTable.GetString(-54044302), StringTable.GetString(-54054415),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Email_Settings, False, String.Empty, Nothing, Nothing)
            ' This is the only parameter in this file with an event handler, and the only
            ' EncryptedString. It also passes a string-table value rather than String.Empty in the
            ' tenth argument. Each of the 60 instances gets its own EventHandler delegate to the
            ' same ActSessionManager.LogOff method.
            Settings.addParameter(StringTable.GetString(-54301001) & suffix, StringTable.GetString(-54064047), StringTable.GetString(-54063944), StringTable.GetString(-54063965),
                                  Settings.ParameterType.EncryptedString, True, False, Settings.SettingsSection.Email_Settings, False, StringTable.GetString(-54063994),
                                  New EventHandler(AddressOf ActSessionManager.LogOff), Nothing)
            Settings.addParameter(StringTable.GetString(-54301027) & suffix, StringTable.GetString(-54063906), StringTable.GetString(-54063922), StringTable.GetString(-54064334),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Email_Settings, False, String.Empty, Nothing, Nothing)
            ' Unlike the other ninth-True Strings in this loop, this one has a non-empty default,
            ' -54064266.
            Settings.addParameter(StringTable.GetString(-54301045) & suffix, StringTable.GetString(-54064382), StringTable.GetString(-54064266), StringTable.GetString(-54064281),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.Email_Settings, True, String.Empty, Nothing, Nothing)
            ' The default is the text of 8250 + i: index 0 gives "8250", index 1 gives "8251" and
            ' index 59 gives "8309". No two instances share a default. The label uses i + 1, so
            ' index 0 is shown as 1 and index 59 as 60.
            Settings.addParameter(StringTable.GetString(-54309301) & suffix, StringTable.GetString(-54064201) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  CStr(8250 + i), StringTable.GetString(-54064256),
                                  Settings.ParameterType.Integer, True, True, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Seven parameters in each pass carry a one-element key array, and each array names a Bool
    ''' added earlier in the same pass with the same suffix. Every such dependency therefore stays
    ''' inside one index; none crosses from index i to another index.
    ''' </summary>
    Private Sub addSyncTemplateSettings()
        ' Adds 48 parameters for each of the 60 indexes, 2880 in all. No suffixed key from this
        ' loop is passed to registerOperation. The keys tied to operations are the unsuffixed ones
        ' added once after the loop.
        For i As Integer = 0 To 59
            Dim suffix As String = StringTable.GetString(-54312585) & i.ToString()
            If i = 0 Then
                suffix = String.Empty
            End If

            ' This String and the next share description -54064520 and differ only in their
            ' defaults, -54064632 and -54373649. The same two defaults alternate in four more
            ' pairs in this pass: -54340724/-54340617, -54364700/-54365126, -54365176/-54365079
            ' and -54384040/-54384064.
            Settings.addParameter(StringTable.GetString(-54340888) & suffix, StringTable.GetString(-54064186), StringTable.GetString(-54064632), StringTable.GetString(-54064520),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54340912) & suffix, StringTable.GetString(-54064456), StringTable.GetString(-54373649), StringTable.GetString(-54064520),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Eight of the ten Strings from here through -54341110 take an empty default. The two
            ' exceptions are -54340724 and -54340617, which use the paired defaults described
            ' above.
            Settings.addParameter(StringTable.GetString(-54341328) & suffix, StringTable.GetString(-54064507), String.Empty, StringTable.GetString(-54064437),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54341347) & suffix, StringTable.GetString(-54064710), String.Empty, StringTable.GetString(-54064645),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54065069) & suffix, StringTable.GetString(-54065083), String.Empty, StringTable.GetString(-54065015),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54341262) & suffix, StringTable.GetString(-54065362), String.Empty, StringTable.GetString(-54065299),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Repeats the default pair of the first two parameters in the pass. This one and the
            ' next share their own description, -54065200.
            Settings.addParameter(StringTable.GetString(-54340724) & suffix, StringTable.GetString(-54065278), StringTable.GetString(-54064632), StringTable.GetString(-54065200),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54340617) & suffix, StringTable.GetString(-54065636), StringTable.GetString(-54373649), StringTable.GetString(-54065200),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54340650) & suffix, StringTable.GetString(-54065563), String.Empty, StringTable.GetString(-54065481),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54341070) & suffix, StringTable.GetString(-54065886), String.Empty, StringTable.GetString(-54065809),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54065725) & suffix, StringTable.GetString(-54066124), String.Empty, StringTable.GetString(-54066172),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54341110) & suffix, StringTable.GetString(-54066023), String.Empty, StringTable.GetString(-54065952),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The default, -54265698, is the first of the two choices. addRadDialerSettings
            ' registers its -54265680 key with the same default and the same two choices.
            Settings.addParameter(StringTable.GetString(-54383389) & suffix, StringTable.GetString(-54066427), StringTable.GetString(-54265698), StringTable.GetString(-54066336),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54265698), StringTable.GetString(-54066196)})
            ' First of four Integers with False in the seventh argument. The defaults of this one
            ' (-54066656) and of -54288748 (-54066914) return in the -54291815 and -54291894
            ' Integers near the end of the pass.
            Settings.addParameter(StringTable.GetString(-54384276) & suffix, StringTable.GetString(-54066215), StringTable.GetString(-54066656), StringTable.GetString(-54066661),
                                  Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54390797) & suffix, StringTable.GetString(-54066620), StringTable.GetString(-54066542), StringTable.GetString(-54066547),
                                  Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54288748) & suffix, StringTable.GetString(-54066886), StringTable.GetString(-54066914), StringTable.GetString(-54066922),
                                  Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Default -54385856. The unsuffixed -54307438 Integer after the loop, -54311214 in
            ' addServerOpsSettings and two CETO Integers on every index use the same id.
            Settings.addParameter(StringTable.GetString(-54288651) & suffix, StringTable.GetString(-54067159), StringTable.GetString(-54385856), StringTable.GetString(-54067185),
                                  Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Default -54064632 and description -54066982 are both reused by the -54384040 String
            ' later in the pass. That String adds a dependency on the -54384124 flag.
            Settings.addParameter(StringTable.GetString(-54364700) & suffix, StringTable.GetString(-54067062), StringTable.GetString(-54064632), StringTable.GetString(-54066982),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' In the same way, the -54384064 String later in the pass copies this default,
            ' -54373649, and this description, -54059146.
            Settings.addParameter(StringTable.GetString(-54365126) & suffix, StringTable.GetString(-54059217), StringTable.GetString(-54373649), StringTable.GetString(-54059146),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54365176) & suffix, StringTable.GetString(-54059086), StringTable.GetString(-54064632), StringTable.GetString(-54059121),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54365079) & suffix, StringTable.GetString(-54059066), StringTable.GetString(-54373649), StringTable.GetString(-54059499),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Bool with default -54302385. No key array in this file names this flag.
            Settings.addParameter(StringTable.GetString(-54379357) & suffix, StringTable.GetString(-54059456), StringTable.GetString(-54302385), StringTable.GetString(-54059387),
                                  Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54379409) & suffix, StringTable.GetString(-54059594), StringTable.GetString(-54302385), StringTable.GetString(-54059552),
                                  Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The key array appends the same suffix as this parameter's own key, so each instance
            ' points at its own -54379409 flag. Index 7 points at the -54379409 base, then
            ' GetString(-54312585), then "7". Without the suffix, all 60 instances would point at
            ' index 0's flag.
            Settings.addParameter(StringTable.GetString(-54381990) & suffix, StringTable.GetString(-54059847), StringTable.GetString(-54053371), StringTable.GetString(-54059815),
                                  Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54379409) & suffix}, {StringTable.GetString(-54302385)})
            ' Bool with default -54302385 and no dependents: no key array names -54371121.
            Settings.addParameter(StringTable.GetString(-54371121) & suffix, StringTable.GetString(-54060209), StringTable.GetString(-54302385), StringTable.GetString(-54060138),
                                  Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Default -54054059 with True in the seventh argument. No parameter depends on it.
            Settings.addParameter(StringTable.GetString(-54378256) & suffix, StringTable.GetString(-54060475), StringTable.GetString(-54054059), StringTable.GetString(-54060392),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Flag for the -54385126 choice String that follows. Its own default, -54302385, is
            ' the same id that the dependency pairs it with, so with the defaults unchanged the
            ' flag starts at the paired value.
            Settings.addParameter(StringTable.GetString(-54385096) & suffix, StringTable.GetString(-54060340), StringTable.GetString(-54302385), StringTable.GetString(-54060773),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Like every key array in these loops, this one carries the instance suffix, so it
            ' names the -54385096 flag of the same index, added just above. Every call in this
            ' file passes the two trailing arrays as one-element arrays of equal length.
            Settings.addParameter(StringTable.GetString(-54385126) & suffix, StringTable.GetString(-54060717), StringTable.GetString(-54385036), StringTable.GetString(-54060647),
                                  Settings.ParameterType.String, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54385036), StringTable.GetString(-54385080)},
                                  {StringTable.GetString(-54385096) & suffix}, {StringTable.GetString(-54302385)})
            Settings.addParameter(StringTable.GetString(-54384984) & suffix, StringTable.GetString(-54060580), StringTable.GetString(-54302385), StringTable.GetString(-54061014),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Flag for the next two Strings. Its default is -54054059, but they pair it with
            ' -54302385, so with the defaults untouched the flag's starting text and the paired
            ' value come from different ids.
            Settings.addParameter(StringTable.GetString(-54384124) & suffix, StringTable.GetString(-54060955), StringTable.GetString(-54054059), StringTable.GetString(-54060877),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' This parameter and the next both name the -54384124 flag of the same index, so both
            ' follow one switch.
            Settings.addParameter(StringTable.GetString(-54384040) & suffix, StringTable.GetString(-54060834), StringTable.GetString(-54064632), StringTable.GetString(-54066982),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54384124) & suffix}, {StringTable.GetString(-54302385)})
            Settings.addParameter(StringTable.GetString(-54384064) & suffix, StringTable.GetString(-54061263), StringTable.GetString(-54373649), StringTable.GetString(-54059146),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54384124) & suffix}, {StringTable.GetString(-54302385)})
            ' Flag named by the -54382252 Bool just below. Its default is -54054059, and its
            ' description, -54061241, is reused by that dependent Bool.
            Settings.addParameter(StringTable.GetString(-54382336) & suffix, StringTable.GetString(-54061301), StringTable.GetString(-54054059), StringTable.GetString(-54061241),
                                  Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The label uses the same string id, -54382252, as the key base. The key array names
            ' this instance's -54382336 flag, added just above.
            Settings.addParameter(StringTable.GetString(-54382252) & suffix, StringTable.GetString(-54382252), StringTable.GetString(-54302385), StringTable.GetString(-54061241),
                                  Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54382336) & suffix}, {StringTable.GetString(-54302385)})
            ' The default is the first of the three choices. addCetoSettings uses the same default
            ' and choice list for its -54351287 key.
            Settings.addParameter(StringTable.GetString(-54379287) & suffix, StringTable.GetString(-54061467), StringTable.GetString(-54379654), StringTable.GetString(-54061500),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54379654), StringTable.GetString(-54379667), StringTable.GetString(-54379684)})
            ' Two choices, with the default -54379697 listed first.
            Settings.addParameter(StringTable.GetString(-54379313) & suffix, StringTable.GetString(-54061343), StringTable.GetString(-54379697), StringTable.GetString(-54061362),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54379697), StringTable.GetString(-54379599)})
            Settings.addParameter(StringTable.GetString(-54379739) & suffix, StringTable.GetString(-54061815), String.Empty, StringTable.GetString(-54061706),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The default, -54061594, is also the first of the two choices.
            Settings.addParameter(StringTable.GetString(-54381052) & suffix, StringTable.GetString(-54061654), StringTable.GetString(-54061594), StringTable.GetString(-54061614),
                                  Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54061594), StringTable.GetString(-54380953)})
            ' Flag for two dependent Bools. Its default, -54302385, matches the value they pair it
            ' with, and its description, -54061920, reappears on the -54383757 Bool.
            Settings.addParameter(StringTable.GetString(-54383409) & suffix, StringTable.GetString(-54061981), StringTable.GetString(-54302385), StringTable.GetString(-54061920),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' This parameter and the next both name the -54383409 flag of the same index, added
            ' just above.
            Settings.addParameter(StringTable.GetString(-54383827) & suffix, StringTable.GetString(-54062295), StringTable.GetString(-54054059), StringTable.GetString(-54062261),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54383409) & suffix}, {StringTable.GetString(-54302385)})
            ' The second dependent of -54383409. Unlike -54383827 it defaults to -54302385 rather
            ' than -54054059, and it reuses the flag's description.
            Settings.addParameter(StringTable.GetString(-54383757) & suffix, StringTable.GetString(-54062553), StringTable.GetString(-54302385), StringTable.GetString(-54061920),
                                  Settings.ParameterType.Bool, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                                  {StringTable.GetString(-54383409) & suffix}, {StringTable.GetString(-54302385)})
            ' The default, -54370994, is the last of the three choices. A reordered or shortened
            ' list should still contain it.
            Settings.addParameter(StringTable.GetString(-54371049) & suffix, StringTable.GetString(-54062424), StringTable.GetString(-54370994), StringTable.GetString(-54062464),
                                  Settings.ParameterType.String, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54306834), StringTable.GetString(-54370977), StringTable.GetString(-54370994)})
            ' String with default -54062722, True in the seventh argument and no choice list.
            Settings.addParameter(StringTable.GetString(-54370949) & suffix, StringTable.GetString(-54062829), StringTable.GetString(-54062722), StringTable.GetString(-54062749),
                                  Settings.ParameterType.String, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The four Integers from here to -54291815 all pass True in the seventh argument. The
            ' -54381990 Integer and the four at -54384276 through -54288651 pass False there.
            Settings.addParameter(StringTable.GetString(-54291936) & suffix, StringTable.GetString(-54062632), StringTable.GetString(-54063058), StringTable.GetString(-54063079),
                                  Settings.ParameterType.Integer, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54291841) & suffix, StringTable.GetString(-54062946), StringTable.GetString(-54384831), StringTable.GetString(-54062876),
                                  Settings.ParameterType.Integer, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54291894) & suffix, StringTable.GetString(-54005923), StringTable.GetString(-54066914), StringTable.GetString(-54005853),
                                  Settings.ParameterType.Integer, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            Settings.addParameter(StringTable.GetString(-54291815) & suffix, StringTable.GetString(-54006248), StringTable.GetString(-54066656), StringTable.GetString(-54006169),
                                  Settings.ParameterType.Integer, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' The default is the first of the three choices.
            Settings.addParameter(StringTable.GetString(-54470972) & suffix, StringTable.GetString(-54006071), StringTable.GetString(-54471396), StringTable.GetString(-54006505),
                                  Settings.ParameterType.String, True, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54471396), StringTable.GetString(-54471410), StringTable.GetString(-54471300)})
        Next

        ' These keys carry no suffix and are added once, after the loop. Each is tied to its
        ' operations right after it is added.
        Settings.addParameter(StringTable.GetString(-54299042), StringTable.GetString(-54006340), String.Empty, StringTable.GetString(-54006389),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' Operation 48 collects seven keys across the file: the five unsuffixed keys registered
        ' here and in the next four calls, plus the two Integers in the notification operationKeys
        ' list.
        Settings.registerOperation(StringTable.GetString(-54299042), 48)
        Settings.addParameter(StringTable.GetString(-54299066), StringTable.GetString(-54006333), String.Empty, StringTable.GetString(-54006768),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54299066), 48)
        Settings.addParameter(StringTable.GetString(-54297729), StringTable.GetString(-54006574), StringTable.GetString(-54007011), StringTable.GetString(-54007020),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54297729), 48)
        Settings.addParameter(StringTable.GetString(-54047206), StringTable.GetString(-54006884), String.Empty, StringTable.GetString(-54006822),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54047206), 48)
        ' The only Bool among the ten unsuffixed keys added after the loop. Its default is
        ' -54054059.
        Settings.addParameter(StringTable.GetString(-54298732), StringTable.GetString(-54007194), StringTable.GetString(-54054059), StringTable.GetString(-54007220),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54298732), 48)
        ' This Integer and the next share default -54007507. The same id is the default of the
        ' -54301720 and -54328714 Integers in addScheduleSettings and of -54004693 in
        ' addServerCredentialSettings.
        Settings.addParameter(StringTable.GetString(-54518385), StringTable.GetString(-54007050), StringTable.GetString(-54007507), StringTable.GetString(-54007516),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' Operation 42 appears only here, so this key is the only one under it.
        Settings.registerOperation(StringTable.GetString(-54518385), 42)
        Settings.addParameter(StringTable.GetString(-54521451), StringTable.GetString(-54007379), StringTable.GetString(-54007507), StringTable.GetString(-54007335),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' This key is tied to two operations, 53 and 54, with one registerOperation call for each.
        Settings.registerOperation(StringTable.GetString(-54521451), 53)
        ' Operation 54 collects just two keys, this one and -54307438 below. Operation 53 appears
        ' only in the call above.
        Settings.registerOperation(StringTable.GetString(-54521451), 54)
        ' This call and the next two leave out the handler and choice arguments that most calls
        ' here pass as Nothing.
        Settings.addParameter(StringTable.GetString(-54007705), StringTable.GetString(-54007631), String.Empty, StringTable.GetString(-54007665),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
        ' Operation 114 is used for this key and the next one, and for no other.
        Settings.registerOperation(StringTable.GetString(-54007705), 114)
        Settings.addParameter(StringTable.GetString(-54007605), StringTable.GetString(-54008025), StringTable.GetString(-54066656), StringTable.GetString(-54007948),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
        Settings.registerOperation(StringTable.GetString(-54007605), 114)
        Settings.addParameter(StringTable.GetString(-54307438), StringTable.GetString(-54007886), StringTable.GetString(-54385856), StringTable.GetString(-54007935),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
        ' This key is tied to six operations. Several are shared with other methods: 54 with the
        ' -54521451 key above, 125 with addCloudSettings, 86 with addServerCredentialSettings and
        ' 23 with addNotificationSettings. Each of those operations draws on more than one key.
        Settings.registerOperation(StringTable.GetString(-54307438), 125)
        Settings.registerOperation(StringTable.GetString(-54307438), 54)
        Settings.registerOperation(StringTable.GetString(-54307438), 23)
        ' Operations 74 and 73 appear only for this key in the whole file, so each has exactly one
        ' key.
        Settings.registerOperation(StringTable.GetString(-54307438), 74)
        Settings.registerOperation(StringTable.GetString(-54307438), 73)
        Settings.registerOperation(StringTable.GetString(-54307438), 86)
    End Sub

    ''' <summary>
    ''' These parameters sit in Email_Settings and CommonGeneral. Five are tied to operations 60 or
    ''' 84. The two DateAndTime parameters and the Bool at -54301854 are tied to none.
    ''' </summary>
    Private Sub addScheduleSettings()
        Settings.addParameter(StringTable.GetString(-54301720), StringTable.GetString(-54008218), StringTable.GetString(-54007507), StringTable.GetString(-54008173),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Email_Settings, False, String.Empty, Nothing, Nothing)
        ' Operation 60 is registered here and nowhere else.
        Settings.registerOperation(StringTable.GetString(-54301720), 60)
        ' Not tied to any operation, although the Integer before it is. It passes True in the
        ' seventh argument.
        Settings.addParameter(StringTable.GetString(-54301854), StringTable.GetString(-54008562), StringTable.GetString(-54054059), StringTable.GetString(-54008493),
                              Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Email_Settings, False, String.Empty, Nothing, Nothing)
        ' DateAndTime with an empty default. Its description, -54008359, is shared with the second
        ' DateAndTime at -54328967.
        Settings.addParameter(StringTable.GetString(-54302280), StringTable.GetString(-54008435), String.Empty, StringTable.GetString(-54008359),
                              Settings.ParameterType.DateAndTime, True, False, Settings.SettingsSection.Email_Settings, False, String.Empty, Nothing, Nothing)
        ' From here to the end of the method, the parameters sit in CommonGeneral rather than
        ' Email_Settings.
        Settings.addParameter(StringTable.GetString(-54328714), StringTable.GetString(-54008709), StringTable.GetString(-54007507), StringTable.GetString(-54008654),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' Operation 84 is also tied to all four keys in addServerTargetSettings.
        Settings.registerOperation(StringTable.GetString(-54328714), 84)
        ' Shares description -54008493 with the -54301854 Bool above.
        Settings.addParameter(StringTable.GetString(-54328339), StringTable.GetString(-54008624), StringTable.GetString(-54054059), StringTable.GetString(-54008493),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54328339), 84)
        Settings.addParameter(StringTable.GetString(-54328967), StringTable.GetString(-54009053), String.Empty, StringTable.GetString(-54008359),
                              Settings.ParameterType.DateAndTime, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        ' String with default -54008988, registered under 84 like its neighbours.
        Settings.addParameter(StringTable.GetString(-54324701), StringTable.GetString(-54008963), StringTable.GetString(-54008988), StringTable.GetString(-54009015),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54324701), 84)
        ' Fourth key under 84 in this method. addServerTargetSettings adds four more, so 84 ends
        ' with eight keys.
        Settings.addParameter(StringTable.GetString(-54323366), StringTable.GetString(-54008959), StringTable.GetString(-54054059), StringTable.GetString(-54008858),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.CommonGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54323366), 84)
    End Sub

    ''' <summary>
    ''' Adds the notification parameters. Only the two keys in operationKeys below are tied to
    ''' operations. Three ApiConnections strings name the -54001955 flag, and one Integer names the
    ''' -54318048 flag.
    ''' </summary>
    Private Sub addNotificationSettings()
        ' Two choices, with the default first. Every parameter from here through -54407218 sits in
        ' Ios_Service_General.
        Settings.addParameter(StringTable.GetString(-54436218), StringTable.GetString(-54009315), StringTable.GetString(-54443939), StringTable.GetString(-54009337),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing,
                              New List(Of String) From {StringTable.GetString(-54443939), StringTable.GetString(-54436061)})
        Settings.addParameter(StringTable.GetString(-54436127), StringTable.GetString(-54009249), StringTable.GetString(-54009276), StringTable.GetString(-54009181),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54436144), StringTable.GetString(-54009113), StringTable.GetString(-54009142), StringTable.GetString(-54009147),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        ' Empty default with False in the ninth argument, unlike the two empty-default Strings
        ' that follow it.
        Settings.addParameter(StringTable.GetString(-54436560), StringTable.GetString(-54009479), String.Empty, StringTable.GetString(-54009440),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54436579), StringTable.GetString(-54009360), StringTable.GetString(-54009384), StringTable.GetString(-54009394),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        ' The trailing string is the key of the parameter added right after this call. The two are
        ' tied only by the matching GetString(-54009681) id, so changing one key means changing
        ' the other. Both calls pass True in the ninth argument and an empty default.
        Settings.addParameter(StringTable.GetString(-54436593), StringTable.GetString(-54009736), String.Empty, StringTable.GetString(-54009757),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, True, String.Empty, Nothing, Nothing,
                              Nothing, Nothing, StringTable.GetString(-54009681))
        Settings.addParameter(StringTable.GetString(-54009681), StringTable.GetString(-54009716), String.Empty, StringTable.GetString(-54009624),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Service_General, True, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54436159), StringTable.GetString(-54001876), StringTable.GetString(-54054059), StringTable.GetString(-54001797),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54001734), StringTable.GetString(-54001756), StringTable.GetString(-54054059), StringTable.GetString(-54001792),
                              Settings.ParameterType.Bool, True, True, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        ' Integer with default -54066656. This key and the next are the two keys in operationKeys
        ' below.
        Settings.addParameter(StringTable.GetString(-54407193), StringTable.GetString(-54001707), StringTable.GetString(-54066656), StringTable.GetString(-54002123),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54407218), StringTable.GetString(-54002108), StringTable.GetString(-54002029), StringTable.GetString(-54002038),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Ios_Service_General, False, String.Empty, Nothing, Nothing)
        ' ApiConnections Bool named by the three Strings that follow. Its own default, -54054059,
        ' is not the id -54302385 that they pair it with.
        Settings.addParameter(StringTable.GetString(-54001955), StringTable.GetString(-54001971), StringTable.GetString(-54054059), StringTable.GetString(-54002413),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        ' This call and the next two all name the -54001955 Bool added just above, paired with the
        ' -54302385 value.
        Settings.addParameter(StringTable.GetString(-54002277), StringTable.GetString(-54002290), String.Empty, StringTable.GetString(-54002200),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54001955)}, {StringTable.GetString(-54302385)})
        Settings.addParameter(StringTable.GetString(-54002646), StringTable.GetString(-54002671), String.Empty, StringTable.GetString(-54002565),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54001955)}, {StringTable.GetString(-54302385)})
        Settings.addParameter(StringTable.GetString(-54002499), StringTable.GetString(-54002514), String.Empty, StringTable.GetString(-54002538),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54001955)}, {StringTable.GetString(-54302385)})

        ' Only these two notification keys are tied to operations, and both get the same four. A
        ' parameter added above but left out of this list gets none.
        Dim operationKeys As New List(Of String) From {StringTable.GetString(-54407193), StringTable.GetString(-54407218)}
        ' Two keys times four numbers gives eight registerOperation calls.
        For Each key As String In operationKeys
            ' Operation 23 also holds the -54307438 key from addSyncTemplateSettings, so it ends
            ' with three keys.
            Settings.registerOperation(key, 23)
            ' Operations 34 and 110 appear only in this loop, so each is tied to exactly these two
            ' keys.
            Settings.registerOperation(key, 34)
            ' Adds these two keys to the five unsuffixed addSyncTemplateSettings keys already
            ' under 48.
            Settings.registerOperation(key, 48)
            Settings.registerOperation(key, 110)
        Next

        ' These five ApiConnections entries are added after the loop and are not in operationKeys,
        ' so none of them gets an operation.
        Settings.addParameter(StringTable.GetString(-54304161), StringTable.GetString(-54002911), StringTable.GetString(-54054059), StringTable.GetString(-54002821),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        ' Integer with default -54066914, the same id as two per-index Integers in
        ' addSyncTemplateSettings.
        Settings.addParameter(StringTable.GetString(-54317615), StringTable.GetString(-54002757), StringTable.GetString(-54066914), StringTable.GetString(-54002711),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54308102), StringTable.GetString(-54003180), StringTable.GetString(-54054059), StringTable.GetString(-54003104),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        ' Flag for the Integer that follows. Its default is -54054059, while the value paired with
        ' it is -54302385.
        Settings.addParameter(StringTable.GetString(-54318048), StringTable.GetString(-54003425), StringTable.GetString(-54054059), StringTable.GetString(-54003353),
                              Settings.ParameterType.Bool, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        ' Names the -54318048 Bool added just above.
        Settings.addParameter(StringTable.GetString(-54317994), StringTable.GetString(-54003206), StringTable.GetString(-54003228), StringTable.GetString(-54003233),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54318048)}, {StringTable.GetString(-54302385)})
    End Sub

    ''' <summary>
    ''' Adds five busy-criteria strings and ties each one to the same eight operations.
    ''' </summary>
    Private Sub addBusyCriteriaSettings()
        ' Five ServiceBusyCriteria Strings. The third, -54389026, defaults to -54003966, and the
        ' fourth, -54389448, has an empty default and True in the ninth argument. The last two
        ' entries of addServerTargetSettings, addServerCredentialSettings and
        ' addServerLeadsSettings follow the same pattern.
        Settings.addParameter(StringTable.GetString(-54389120), StringTable.GetString(-54003606), StringTable.GetString(-54003632), StringTable.GetString(-54003645),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54389016), StringTable.GetString(-54003464), StringTable.GetString(-54003481), StringTable.GetString(-54003503),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54389026), StringTable.GetString(-54003921), StringTable.GetString(-54003966), StringTable.GetString(-54003843),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54389448), StringTable.GetString(-54003792), String.Empty, StringTable.GetString(-54003817),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, True, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54389406), StringTable.GetString(-54003765), StringTable.GetString(-54004173), StringTable.GetString(-54004179),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)

        ' Every key added above appears here exactly once. A parameter added to this method but
        ' not to this list is tied to none of the eight operations.
        Dim operationKeys As New List(Of String) From {StringTable.GetString(-54389120), StringTable.GetString(-54389016), StringTable.GetString(-54389448),
                                                       StringTable.GetString(-54389026), StringTable.GetString(-54389406)}
        ' The list does not follow the add order, since -54389448 comes before -54389026. Five
        ' keys times eight numbers gives 40 registerOperation calls.
        For Each key As String In operationKeys
            ' Apart from 32, each of the eight numbers in this loop appears only here, so each
            ' collects exactly these five keys.
            Settings.registerOperation(key, 30)
            Settings.registerOperation(key, 27)
            Settings.registerOperation(key, 36)
            ' 32 is the one number of the eight that addBusyDialerSettings also uses, so operation
            ' 32 ends with nine keys.
            Settings.registerOperation(key, 32)
            Settings.registerOperation(key, 19)
            Settings.registerOperation(key, 20)
            Settings.registerOperation(key, 37)
            Settings.registerOperation(key, 31)
        Next
    End Sub

    ''' <summary>
    ''' Adds four ApiConnections strings, all tied to operation 84, which several
    ''' addScheduleSettings keys also use.
    ''' </summary>
    Private Sub addServerTargetSettings()
        ' Default -54053881, shared with two Strings in addCommonSettings.
        Settings.addParameter(StringTable.GetString(-54004111), StringTable.GetString(-54004135), StringTable.GetString(-54053881), StringTable.GetString(-54004145),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004096), StringTable.GetString(-54003978), StringTable.GetString(-54004011), StringTable.GetString(-54004020),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004442), StringTable.GetString(-54004480), StringTable.GetString(-54003966), StringTable.GetString(-54004383),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004320), StringTable.GetString(-54004342), String.Empty, StringTable.GetString(-54004245),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ApiConnections, True, String.Empty, Nothing, Nothing)

        ' Lists all four keys added above. A key missing from this list is not tied to operation
        ' 84.
        Dim operationKeys As New List(Of String) From {StringTable.GetString(-54004111), StringTable.GetString(-54004096), StringTable.GetString(-54004320),
                                                       StringTable.GetString(-54004442)}
        ' Again the list order differs from the add order: -54004320 comes before -54004442.
        For Each key As String In operationKeys
            Settings.registerOperation(key, 84)
        Next
    End Sub

    ''' <summary>
    ''' Adds five credential parameters, all tied to operation 86. Operation 86 is also tied to the
    ''' -54307438 key in addSyncTemplateSettings.
    ''' </summary>
    Private Sub addServerCredentialSettings()
        ' Integer with default -54007507. The four Strings after it share default ids, in order,
        ' with four of the five Strings in addServerLeadsSettings: -54004963, -54004807,
        ' -54003966, then an empty default with True in the ninth argument.
        Settings.addParameter(StringTable.GetString(-54004693), StringTable.GetString(-54004732), StringTable.GetString(-54007507), StringTable.GetString(-54004552),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004518), StringTable.GetString(-54004931), StringTable.GetString(-54004963), StringTable.GetString(-54004145),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004870), StringTable.GetString(-54004901), StringTable.GetString(-54004807), StringTable.GetString(-54004819),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54004776), StringTable.GetString(-54005187), StringTable.GetString(-54003966), StringTable.GetString(-54005233),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54005071), StringTable.GetString(-54005102), String.Empty, StringTable.GetString(-54005020),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServicesGeneral, True, String.Empty, Nothing, Nothing)

        ' Every key added above appears here once. A key left out is not tied to operation 86.
        Dim operationKeys As New List(Of String) From {StringTable.GetString(-54004693), StringTable.GetString(-54004518), StringTable.GetString(-54004870),
                                                       StringTable.GetString(-54004776), StringTable.GetString(-54005071)}
        For Each key As String In operationKeys
            Settings.registerOperation(key, 86)
        Next
    End Sub

    ''' <summary>
    ''' Ties each of the four keys to operation 32 one at a time. Operation 32 is also among the
    ''' eight that addBusyCriteriaSettings ties to its own keys.
    ''' </summary>
    Private Sub addBusyDialerSettings()
        ' Four ServiceBusyCriteria Strings with empty defaults and False in the ninth argument.
        ' Unlike in addBusyCriteriaSettings, each one is registered right after it is added
        ' instead of through a key list.
        Settings.addParameter(StringTable.GetString(-54336091), StringTable.GetString(-54005481), String.Empty, StringTable.GetString(-54005378),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54336091), 32)
        Settings.addParameter(StringTable.GetString(-54336185), StringTable.GetString(-54005320), String.Empty, StringTable.GetString(-54005345),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54336185), 32)
        Settings.addParameter(StringTable.GetString(-54336106), StringTable.GetString(-54005265), String.Empty, StringTable.GetString(-54005307),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54336106), 32)
        Settings.addParameter(StringTable.GetString(-54336015), StringTable.GetString(-54005634), String.Empty, StringTable.GetString(-54005660),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.ServiceBusyCriteria, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54336015), 32)
    End Sub

    ''' <summary>
    ''' Adds four Ios_Push_Apns parameters, each tied to operation 99. Two of the defaults start
    ''' with JsonSettings.programDataPath.
    ''' </summary>
    Private Sub addServerOpsSettings()
        ' Integer with default -54385856.
        Settings.addParameter(StringTable.GetString(-54311214), StringTable.GetString(-54005585), StringTable.GetString(-54385856), StringTable.GetString(-54005620),
                              Settings.ParameterType.Integer, True, False, Settings.SettingsSection.Ios_Push_Apns, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54311214), 99)
        ' The default is JsonSettings.programDataPath followed by the -54014128 text, yet the type
        ' is String rather than FolderPath.
        Settings.addParameter(StringTable.GetString(-54311764), StringTable.GetString(-54014200), JsonSettings.programDataPath & StringTable.GetString(-54014128), StringTable.GetString(-54014138),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Push_Apns, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54311764), 99)
        ' Uses the same JsonSettings.programDataPath prefix, followed by the -54014416 text, and
        ' is also typed String.
        Settings.addParameter(StringTable.GetString(-54312523), StringTable.GetString(-54013972), JsonSettings.programDataPath & StringTable.GetString(-54014416), StringTable.GetString(-54014439),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Push_Apns, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54312523), 99)
        ' Default -54014319, the same id used by the first CTI key, by -54431678 in
        ' addCloudSettings and by -54024793 in addDebugSettings.
        Settings.addParameter(StringTable.GetString(-54310018), StringTable.GetString(-54014400), StringTable.GetString(-54014319), StringTable.GetString(-54014329),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.Ios_Push_Apns, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54310018), 99)
    End Sub

    ''' <summary>
    ''' Adds five iOS_Certificates parameters, all tied to operation 106.
    ''' </summary>
    Private Sub addServerLeadsSettings()
        Settings.addParameter(StringTable.GetString(-54361221), StringTable.GetString(-54014703), StringTable.GetString(-54004963), StringTable.GetString(-54014613),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.iOS_Certificates, False, String.Empty, Nothing, Nothing)
        ' The one Leads default, -54014492, with no counterpart in addServerCredentialSettings.
        Settings.addParameter(StringTable.GetString(-54361262), StringTable.GetString(-54014576), StringTable.GetString(-54014492), StringTable.GetString(-54014511),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.iOS_Certificates, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54361204), StringTable.GetString(-54014970), StringTable.GetString(-54004807), StringTable.GetString(-54014882),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.iOS_Certificates, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54361165), StringTable.GetString(-54014841), StringTable.GetString(-54003966), StringTable.GetString(-54014774),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.iOS_Certificates, False, String.Empty, Nothing, Nothing)
        Settings.addParameter(StringTable.GetString(-54361115), StringTable.GetString(-54015119), String.Empty, StringTable.GetString(-54015164),
                              Settings.ParameterType.String, True, False, Settings.SettingsSection.iOS_Certificates, True, String.Empty, Nothing, Nothing)

        ' Every key added above appears here once. A key left out is not tied to operation 106.
        Dim operationKeys As New List(Of String) From {StringTable.GetString(-54361221), StringTable.GetString(-54361262), StringTable.GetString(-54361204),
                                                       StringTable.GetString(-54361165), StringTable.GetString(-54361115)}
        For Each key As String In operationKeys
            Settings.registerOperation(key, 106)
        Next
    End Sub

    ''' <summary>
    ''' Adds one shared key, then nine per-instance keys for indexes 0 to 59, all tied to operation
    ''' 109. That makes 541 parameters and 541 registerOperation calls.
    ''' </summary>
    Private Sub addRadDialerSettings()
        ' Unlike the -54383389 copies in addSyncTemplateSettings, which share its default and
        ' choices, this key is added only once, without a suffix. It passes False in both the
        ' sixth and seventh arguments.
        Settings.addParameter(StringTable.GetString(-54265680), StringTable.GetString(-54015000), StringTable.GetString(-54265698), StringTable.GetString(-54015032),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                              New List(Of String) From {StringTable.GetString(-54265698), StringTable.GetString(-54066196)})
        Settings.registerOperation(StringTable.GetString(-54265680), 109)

        ' Each pass ties nine keys to 109, so after the loop the shared key and the per-index keys
        ' bring that number to 1 + 9 × 60 = 541 keys.
        For i As Integer = 0 To 59
            Dim suffix As String = StringTable.GetString(-54312585) & i.ToString()
            If i = 0 Then
                suffix = String.Empty
            End If

            ' The registerOperation key must be built with the same suffix as the addParameter
            ' key, or the operation is tied to a key that was never added. The label and
            ' description use i + 1, so index 0 reads as 1.
            Settings.addParameter(StringTable.GetString(-54267075) & suffix, StringTable.GetString(-54015403) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54015298) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54267075) & suffix, 109)
            ' Example for i = 2: the key is the -54267172 base, the separator and "2". The label
            ' is the -54015357 text, "3", then the -54318096 text, and the description ends with
            ' "3" and the -54298159 text.
            Settings.addParameter(StringTable.GetString(-54267172) & suffix, StringTable.GetString(-54015357) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54015264) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54267172) & suffix, 109)
            Settings.addParameter(StringTable.GetString(-54266877) & suffix, StringTable.GetString(-54015703) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54015721) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54266877) & suffix, 109)
            Settings.addParameter(StringTable.GetString(-54266771) & suffix, StringTable.GetString(-54015651) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54015558) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54266771) & suffix, 109)
            Settings.addParameter(StringTable.GetString(-54265774) & suffix, StringTable.GetString(-54015613) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54015516) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54265774) & suffix, 109)
            ' The default, -54015888, is the second of the two choices.
            Settings.addParameter(StringTable.GetString(-54267017) & suffix, StringTable.GetString(-54015973) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54015888), StringTable.GetString(-54015904) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54015831), StringTable.GetString(-54015888)})
            Settings.registerOperation(StringTable.GetString(-54267017) & suffix, 109)
            ' The default, -54015749, is the second of the two choices.
            Settings.addParameter(StringTable.GetString(-54267719) & suffix, StringTable.GetString(-54015838) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54015749), StringTable.GetString(-54015765) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54016208), StringTable.GetString(-54015749)})
            Settings.registerOperation(StringTable.GetString(-54267719) & suffix, 109)
            ' Empty default and no choice list, like the five parameters before the two choice
            ' parameters.
            Settings.addParameter(StringTable.GetString(-54266641) & suffix, StringTable.GetString(-54016211) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54016245) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54266641) & suffix, 109)
            Settings.addParameter(StringTable.GetString(-54266668) & suffix, StringTable.GetString(-54016167) & CStr(i + 1) & StringTable.GetString(-54318096), String.Empty,
                                  StringTable.GetString(-54016185) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.registerOperation(StringTable.GetString(-54266668) & suffix, 109)
        Next
    End Sub

    ''' <summary>
    ''' Adds 12 parameters for each of the 60 indexes, 720 in all. Unlike the rad dialer and CTI
    ''' loops, none of these keys is tied to an operation.
    ''' </summary>
    Private Sub addCetoSettings()
        ' Each index gets five Integers, six plain Strings and one choice String. Every label is
        ' built from its label id, i + 1 and then -54318096, the same way as in
        ' addRadDialerSettings.
        For i As Integer = 0 To 59
            Dim suffix As String = StringTable.GetString(-54312585) & i.ToString()
            If i = 0 Then
                suffix = String.Empty
            End If

            Settings.addParameter(StringTable.GetString(-54350883) & suffix, StringTable.GetString(-54016118) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54016019), StringTable.GetString(-54016028) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351303) & suffix, StringTable.GetString(-54016474) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54016391), StringTable.GetString(-54016400) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351323) & suffix, StringTable.GetString(-54016334) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54016363), StringTable.GetString(-54016372) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            ' This Integer and the next both default to -54385856.
            Settings.addParameter(StringTable.GetString(-54351359) & suffix, StringTable.GetString(-54016306) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54385856), StringTable.GetString(-54016735) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351251) & suffix, StringTable.GetString(-54016669) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54385856), StringTable.GetString(-54016702) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            ' Five of the six plain Strings in this pass have empty defaults. Only -54351859 has
            ' one, -54017160.
            Settings.addParameter(StringTable.GetString(-54351365) & suffix, StringTable.GetString(-54016636) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  String.Empty, StringTable.GetString(-54016571) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351410) & suffix, StringTable.GetString(-54016925) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  String.Empty, StringTable.GetString(-54016869) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351859) & suffix, StringTable.GetString(-54017232) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54017160), StringTable.GetString(-54017175) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351780) & suffix, StringTable.GetString(-54017145) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  String.Empty, StringTable.GetString(-54017082) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351705) & suffix, StringTable.GetString(-54017463) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  String.Empty, StringTable.GetString(-54017397) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            Settings.addParameter(StringTable.GetString(-54351639) & suffix, StringTable.GetString(-54017773) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  String.Empty, StringTable.GetString(-54017716) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
            ' The default and the three choices are the same ids used by the -54379287 key in
            ' addSyncTemplateSettings.
            Settings.addParameter(StringTable.GetString(-54351287) & suffix, StringTable.GetString(-54017591) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  StringTable.GetString(-54379654), StringTable.GetString(-54018024) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                                  New List(Of String) From {StringTable.GetString(-54379654), StringTable.GetString(-54379667), StringTable.GetString(-54379684)})
        Next
    End Sub

    ''' <summary>
    ''' Every parameter in this method, including the 60 per-instance keys, is tied to operation
    ''' 124.
    ''' </summary>
    Private Sub addCtiSettings()
        ' Default -54014319 and label -54017896. The -54431678 entry in addCloudSettings reuses
        ' both ids.
        Settings.addParameter(StringTable.GetString(-54017857), StringTable.GetString(-54017896), StringTable.GetString(-54014319), StringTable.GetString(-54017802),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54017857), 124)

        ' Unlike the other per-index groups, the default here also depends on the index, so each
        ' of the 60 keys starts from a different text.
        For i As Integer = 0 To 59
            Dim suffix As String = StringTable.GetString(-54312585) & i.ToString()
            If i = 0 Then
                suffix = String.Empty
            End If

            ' The default appends the instance suffix too, not just the key. Index 0's default is
            ' JsonSettings.programDataAltPath followed by the -54010019 string. Index 3's default ends with
            ' GetString(-54312585) and "3", so every instance starts with a different value.
            Settings.addParameter(StringTable.GetString(-54010093) & suffix, StringTable.GetString(-54010112) & CStr(i + 1) & StringTable.GetString(-54318096),
                                  JsonSettings.programDataAltPath & StringTable.GetString(-54010019) & suffix, StringTable.GetString(-54009927) & CStr(i + 1) & StringTable.GetString(-54298159),
                                  Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
            ' Registering inside the loop gives operation 124 sixty per-index keys, one for each
            ' default built above.
            Settings.registerOperation(StringTable.GetString(-54010093) & suffix, 124)
        Next

        ' The 37 parameters from here to the end of the method are unsuffixed. Each is registered
        ' under 124 straight after it is added.
        Settings.addParameter(StringTable.GetString(-54009896), StringTable.GetString(-54009916), StringTable.GetString(-54352734), StringTable.GetString(-54010342),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54009896), 124)
        Settings.addParameter(StringTable.GetString(-54010260), StringTable.GetString(-54010300), StringTable.GetString(-54010202), StringTable.GetString(-54010226),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010260), 124)
        Settings.addParameter(StringTable.GetString(-54010157), StringTable.GetString(-54010582), StringTable.GetString(-54010620), StringTable.GetString(-54010518),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010157), 124)
        Settings.addParameter(StringTable.GetString(-54010441), StringTable.GetString(-54010483), StringTable.GetString(-54010400), StringTable.GetString(-54010410),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010441), 124)
        Settings.addParameter(StringTable.GetString(-54010855), StringTable.GetString(-54010875), StringTable.GetString(-54418932), StringTable.GetString(-54010789),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010855), 124)
        Settings.addParameter(StringTable.GetString(-54010707), StringTable.GetString(-54010742), StringTable.GetString(-54010648), StringTable.GetString(-54010663),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010707), 124)
        ' Default -54303763 is also the default and first choice of the -54418608 list further
        ' down.
        Settings.addParameter(StringTable.GetString(-54011085), StringTable.GetString(-54011118), StringTable.GetString(-54303763), StringTable.GetString(-54011021),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011085), 124)
        Settings.addParameter(StringTable.GetString(-54011060), StringTable.GetString(-54010963), StringTable.GetString(-54418823), StringTable.GetString(-54011000),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011060), 124)
        Settings.addParameter(StringTable.GetString(-54010909), StringTable.GetString(-54010942), StringTable.GetString(-54011358), StringTable.GetString(-54011371),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54010909), 124)
        Settings.addParameter(StringTable.GetString(-54011295), StringTable.GetString(-54011314), StringTable.GetString(-54011220), StringTable.GetString(-54011235),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011295), 124)
        Settings.addParameter(StringTable.GetString(-54011145), StringTable.GetString(-54011178), StringTable.GetString(-54011594), StringTable.GetString(-54011623),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011145), 124)
        Settings.addParameter(StringTable.GetString(-54011531), StringTable.GetString(-54011575), StringTable.GetString(-54011478), StringTable.GetString(-54011490),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011531), 124)
        ' Default -54418504 is the second choice in the -54418608 list further down.
        Settings.addParameter(StringTable.GetString(-54011409), StringTable.GetString(-54011451), StringTable.GetString(-54418504), StringTable.GetString(-54011880),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011409), 124)
        Settings.addParameter(StringTable.GetString(-54011797), StringTable.GetString(-54011829), StringTable.GetString(-54011735), StringTable.GetString(-54011751),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011797), 124)
        Settings.addParameter(StringTable.GetString(-54011661), StringTable.GetString(-54011692), StringTable.GetString(-54012106), StringTable.GetString(-54012133),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011661), 124)
        Settings.addParameter(StringTable.GetString(-54012061), StringTable.GetString(-54012089), StringTable.GetString(-54011996), StringTable.GetString(-54012021),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54012061), 124)
        Settings.addParameter(StringTable.GetString(-54011938), StringTable.GetString(-54012363), StringTable.GetString(-54012408), StringTable.GetString(-54012410),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54011938), 124)
        Settings.addParameter(StringTable.GetString(-54012343), StringTable.GetString(-54012249), StringTable.GetString(-54012175), StringTable.GetString(-54012198),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54012343), 124)
        ' This key array names -54012453, a parameter added further down in this same method.
        ' Every other key array in this file names a parameter added earlier. It is also the only
        ' one paired with the -54054059 value instead of -54302385. The link is just the shared
        ' string id, so both places must keep the same id.
        Settings.addParameter(StringTable.GetString(-54012553), StringTable.GetString(-54012595), StringTable.GetString(-54309504), StringTable.GetString(-54012519),
                              Settings.ParameterType.Integer, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54012453)}, {StringTable.GetString(-54054059)})
        Settings.registerOperation(StringTable.GetString(-54012553), 124)
        Settings.addParameter(StringTable.GetString(-54012876), StringTable.GetString(-54012905), String.Empty, StringTable.GetString(-54012823),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54012876), 124)
        Settings.addParameter(StringTable.GetString(-54012793), StringTable.GetString(-54012710), String.Empty, StringTable.GetString(-54013135),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54012793), 124)
        ' This Bool and the next use the shorter addParameter form and default to -54044302. The
        ' same id is the default of the -54053708 Database Bool and of the per-index -54504667,
        ' -54049333 and -54301120 Bools.
        Settings.addParameter(StringTable.GetString(-54013108), StringTable.GetString(-54013016), StringTable.GetString(-54044302), StringTable.GetString(-54012934),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
        Settings.registerOperation(StringTable.GetString(-54013108), 124)
        Settings.addParameter(StringTable.GetString(-54013436), StringTable.GetString(-54013330), StringTable.GetString(-54044302), StringTable.GetString(-54013260),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty)
        Settings.registerOperation(StringTable.GetString(-54013436), 124)
        ' Builds the list from an array rather than with From. Either way the list holds the four
        ' ids. The default, -54013507, is the first of them.
        Settings.addParameter(StringTable.GetString(-54013694), StringTable.GetString(-54013603), StringTable.GetString(-54013507), StringTable.GetString(-54013538),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                              New List(Of String)({StringTable.GetString(-54013507), StringTable.GetString(-54013502), StringTable.GetString(-54013912), StringTable.GetString(-54013921)}))
        Settings.registerOperation(StringTable.GetString(-54013694), 124)
        ' Bool with default -54054059. The five Bools from -54013840 to -54418574 all use this
        ' default except -54012453.
        Settings.addParameter(StringTable.GetString(-54013840), StringTable.GetString(-54013875), StringTable.GetString(-54054059), StringTable.GetString(-54013780),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54013840), 124)
        Settings.addParameter(StringTable.GetString(-54013737), StringTable.GetString(-54022357), StringTable.GetString(-54054059), StringTable.GetString(-54022391),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54013737), 124)
        ' The flag named by -54012553 above. Its default is -54302385, while -54012553 pairs it
        ' with -54054059, so with the defaults untouched the two ids differ.
        Settings.addParameter(StringTable.GetString(-54012453), StringTable.GetString(-54022180), StringTable.GetString(-54302385), StringTable.GetString(-54022609),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54012453), 124)
        Settings.addParameter(StringTable.GetString(-54418666), StringTable.GetString(-54022561), StringTable.GetString(-54054059), StringTable.GetString(-54022475),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54418666), 124)
        ' Flag for the -54022776 String that follows. Its default is -54054059, while the paired
        ' value is -54302385.
        Settings.addParameter(StringTable.GetString(-54418574), StringTable.GetString(-54022864), StringTable.GetString(-54054059), StringTable.GetString(-54022899),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54418574), 124)
        ' Names the -54418574 Bool added just above.
        Settings.addParameter(StringTable.GetString(-54022776), StringTable.GetString(-54022674), StringTable.GetString(-54023108), StringTable.GetString(-54023139),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing,
                              {StringTable.GetString(-54418574)}, {StringTable.GetString(-54302385)})
        Settings.registerOperation(StringTable.GetString(-54022776), 124)
        ' The default, -54303763, is the first of the four choices.
        Settings.addParameter(StringTable.GetString(-54418608), StringTable.GetString(-54023098), StringTable.GetString(-54303763), StringTable.GetString(-54023005),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing,
                              New List(Of String)({StringTable.GetString(-54303763), StringTable.GetString(-54418504), StringTable.GetString(-54418514), StringTable.GetString(-54418553)}))
        Settings.registerOperation(StringTable.GetString(-54418608), 124)
        ' String with default -54023374 and no choice list.
        Settings.addParameter(StringTable.GetString(-54022922), StringTable.GetString(-54022958), StringTable.GetString(-54023374), StringTable.GetString(-54023400),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54022922), 124)
        ' This Bool and the next two all default to -54054059. No key array names them.
        Settings.addParameter(StringTable.GetString(-54417455), StringTable.GetString(-54023209), StringTable.GetString(-54054059), StringTable.GetString(-54023627),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54417455), 124)
        Settings.addParameter(StringTable.GetString(-54417870), StringTable.GetString(-54023571), StringTable.GetString(-54054059), StringTable.GetString(-54023603),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54417870), 124)
        Settings.addParameter(StringTable.GetString(-54023549), StringTable.GetString(-54023443), StringTable.GetString(-54054059), StringTable.GetString(-54023487),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54023549), 124)
        Settings.addParameter(StringTable.GetString(-54023860), StringTable.GetString(-54023765), StringTable.GetString(-54023696), StringTable.GetString(-54023706),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54023860), 124)

        ' Json.NET serializes an empty Dictionary(Of String, Dictionary(Of String, String)) as
        ' "{}". The default is therefore well-formed JSON of the same nested shape rather than an
        ' empty string. It is stored as a plain String parameter.
        Dim emptyMappings As String = JsonConvert.SerializeObject(New Dictionary(Of String, Dictionary(Of String, String)), JsonSettings.DefaultOptions)
        ' The default is the JSON text built above. Type String means the store keeps it as text,
        ' not as a dictionary.
        Settings.addParameter(StringTable.GetString(-54024162), StringTable.GetString(-54024188), emptyMappings, StringTable.GetString(-54024085),
                              Settings.ParameterType.String, False, True, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' The last of the 98 registerOperation calls for 124 in this method.
        Settings.registerOperation(StringTable.GetString(-54024162), 124)
    End Sub

    ''' <summary>
    ''' Adds six parameters, each tied to operation 125, which the -54307438 key in
    ''' addSyncTemplateSettings also uses. The -54431678 entry reuses the label and default ids of
    ''' the first parameter in addCtiSettings.
    ''' </summary>
    Private Sub addCloudSettings()
        ' The default is JsonSettings.programDataAltPath plus the -54024014 text. The per-index
        ' CTI defaults use the same base path, but no suffix is added here.
        Settings.addParameter(StringTable.GetString(-54515903), StringTable.GetString(-54024106), JsonSettings.programDataAltPath & StringTable.GetString(-54024014), StringTable.GetString(-54024051),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54515903), 125)
        ' Bool with default -54054059. It is the only Bool in this method.
        Settings.addParameter(StringTable.GetString(-54431689), StringTable.GetString(-54023993), StringTable.GetString(-54054059), StringTable.GetString(-54024402),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54431689), 125)
        ' Only the key and the description (-54024284 instead of -54017802) differ from the first
        ' CTI parameter.
        Settings.addParameter(StringTable.GetString(-54431678), StringTable.GetString(-54017896), StringTable.GetString(-54014319), StringTable.GetString(-54024284),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54431678), 125)
        Settings.addParameter(StringTable.GetString(-54435422), StringTable.GetString(-54024239), StringTable.GetString(-54024642), StringTable.GetString(-54024658),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54435422), 125)
        Settings.addParameter(StringTable.GetString(-54435783), StringTable.GetString(-54024595), StringTable.GetString(-54024628), StringTable.GetString(-54024514),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54435783), 125)
        ' Empty default. It is the only parameter in this method without a string-table default.
        Settings.addParameter(StringTable.GetString(-54435106), StringTable.GetString(-54024449), String.Empty, StringTable.GetString(-54024488),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' Operation 125 ends with seven keys: these six and -54307438.
        Settings.registerOperation(StringTable.GetString(-54435106), 125)
    End Sub

    ''' <summary>
    ''' Adds four parameters, each tied to operation 128 and to no other.
    ''' </summary>
    Private Sub addDebugSettings()
        ' String with default -54053371. That id is the default of an Integer in addCommonSettings
        ' and of the per-index -54381990 Integer.
        Settings.addParameter(StringTable.GetString(-54314491), StringTable.GetString(-54024854), StringTable.GetString(-54053371), StringTable.GetString(-54024891),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54314491), 128)
        Settings.addParameter(StringTable.GetString(-54024793), StringTable.GetString(-54024826), StringTable.GetString(-54014319), StringTable.GetString(-54024740),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54024793), 128)
        ' Bool with default -54302385. It is the only Bool among the four debug parameters.
        Settings.addParameter(StringTable.GetString(-54320045), StringTable.GetString(-54025197), StringTable.GetString(-54302385), StringTable.GetString(-54025213),
                              Settings.ParameterType.Bool, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        Settings.registerOperation(StringTable.GetString(-54320045), 128)
        ' String with default -54066914. Everywhere else in this file that id is the default of an
        ' Integer.
        Settings.addParameter(StringTable.GetString(-54319937), StringTable.GetString(-54025055), StringTable.GetString(-54066914), StringTable.GetString(-54024974),
                              Settings.ParameterType.String, False, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing, Nothing)
        ' Operation 128 holds just these four keys.
        Settings.registerOperation(StringTable.GetString(-54319937), 128)
    End Sub

End Module
