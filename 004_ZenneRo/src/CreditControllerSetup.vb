' Creates and migrates the credit-controller part of the database, and reads and writes the
' reminder patterns, email templates, agencies and customer contacts stored there. A fresh schema
' is built by CreateSchema, which runs the base scripts and CreateInitialTables, then drives every
' step of OnSchemaLoaded before recording the final version. Template creation feeds its new row
' ids into reminder patterns. Cover templates are then patched into patterns held in the shared
' list CreditControllerFunctions.ReminderPattern.reminderPatternList, so that list must be filled
' first. Nested objects (reminders, contacts, account references) are stored as Newtonsoft JSON
' strings, and most readers substitute a default object when a stored value fails to parse.
Imports Newtonsoft.Json

''' <summary>
''' Every database call goes through the ExecuteBatch and ExecuteQuery methods inherited from
''' DatabaseBase. The integer argument after the parameter list is passed as 0 here unless a
''' companyId is supplied. ExecuteBatch returns a PageState whose GetCount is checked against 1 for
''' success and whose GetLimit is read as the id of a newly inserted row.
''' </summary>
Friend NotInheritable Class CreditControllerSetup
    Inherits DatabaseBase

    ''' <summary>
    ''' Passes the schema name straight to DatabaseBase with a fixed False flag; nothing else is set
    ''' up here.
    ''' </summary>
    Friend Sub New(schema As String)
        MyBase.New(schema, False)
    End Sub

    ''' <summary>
    ''' The order matters: the base scripts and the version script must run before
    ''' CreateInitialTables, and the tables must exist before OnSchemaLoaded runs its upgrade steps
    ''' against them.
    ''' </summary>
    Protected Overrides Sub CreateSchema()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54325467), 53200US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54325384), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54325316), 53201US, 0S, 0)
        ' The version written by this script is built from the same number 91 that SchemaVersion
        ' is set to at the end of this method, so the two stay in step.
        Dim versionSql As String = StringTable.GetString(-54325357) & CStr(91) & StringTable.GetString(-54325462)
        MyBase.ExecuteBatch(versionSql, Nothing, 0, False)
        CreateInitialTables()
        ' Setting the version to 14 makes every threshold test in OnSchemaLoaded true, so a new
        ' database gets all upgrade steps. It also leaves viewCreditControllerFunctionality False,
        ' so Upgrade86 creates the default cover templates.
        SchemaVersion = CStr(14)
        OnSchemaLoaded()
        ' 91 is above every threshold in OnSchemaLoaded (the highest is 88), so a later pass with
        ' this value skips every step.
        SchemaVersion = CStr(91)
    End Sub

    ''' <summary>
    ''' Apply the steps needed to get the db up to the current version
    ''' </summary>
    Protected Overrides Sub OnSchemaLoaded()
        ' SchemaVersion is parsed again before each step, but none of the upgrade methods in this
        ' class changes it, so every test compares against the starting version. For example,
        ' starting at "63", the checks for 35, 36, 62 and 63 fail, and upgrade63to64 through
        ' upgrade88to89 all run in order, with Upgrade86 receiving False.
        If Integer.Parse(SchemaVersion) < 35 Then
            Upgrade14to35()
        End If
        If Integer.Parse(SchemaVersion) < 36 Then
            Upgrade35to36()
        End If
        If Integer.Parse(SchemaVersion) < 62 Then
            Upgrade61to62()
        End If
        If Integer.Parse(SchemaVersion) < 63 Then
            Upgrade62to63()
        End If
        If Integer.Parse(SchemaVersion) < 64 Then
            upgrade63to64()
        End If
        If Integer.Parse(SchemaVersion) < 65 Then
            upgrade64to65()
        End If

        ' This flag is True only when the starting version is already 79 or higher. In that case
        ' Upgrade86 skips creating default cover templates; below 79, upgrade78to79 runs and the
        ' flag stays False.
        Dim viewCreditControllerFunctionality As Boolean = False

        If Integer.Parse(SchemaVersion) < 79 Then
            upgrade78to79()
        Else
            viewCreditControllerFunctionality = True
        End If
        If Integer.Parse(SchemaVersion) < 80 Then
            upgrade79to80()
        End If
        If Integer.Parse(SchemaVersion) < 83 Then
            upgrade82to83()
        End If
        If Integer.Parse(SchemaVersion) < 86 Then
            Upgrade86(viewCreditControllerFunctionality)
        End If
        ' The thresholds here do not follow the method names: a database at exactly version 87
        ' skips upgrade87to88 and runs only upgrade88to89.
        If Integer.Parse(SchemaVersion) < 87 Then
            upgrade87to88()
        End If
        If Integer.Parse(SchemaVersion) < 88 Then
            upgrade88to89()
        End If
    End Sub

    ''' <summary>
    ''' Runs nine logged table scripts in a fixed order. It then calls CreateDefaultEmailTemplates,
    ''' which also inserts the default reminder pattern, so every table those inserts touch must
    ''' already exist by that point.
    ''' </summary>
    Private Sub CreateInitialTables()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54288696), 53202US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54289109), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54289231), 53203US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54289257), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54289569), 53204US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54289485), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54289804), 53205US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54289840), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54290024), 53206US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54289933), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54290405), 53207US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54290307), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54290504), 53208US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54290551), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54290899), 53209US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54290933), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54290709), 53210US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54290730), Nothing, 0, False)
        CreateDefaultEmailTemplates()
    End Sub

    ''' <summary>
    ''' Runs two scripts, then inserts the default email templates and reminder pattern, then the
    ''' cover templates. CreateDefaultCoverTemplates has to follow CreateDefaultEmailTemplates
    ''' because AssignCoverTemplates patches the pattern list that CreateDefaultReminderPattern has
    ''' just installed. The third batch receives the new pattern's id. Last, the shared pattern and
    ''' template lists are reloaded for companyId from CreditControllerOperations.
    ''' </summary>
    Friend Sub CreateReminderPatternsFor(companyId As Integer)
        MyBase.ExecuteBatch(StringTable.GetString(-54291087), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54291120), Nothing, 0, False)
        Dim patternId As Integer = CreateDefaultEmailTemplates()
        CreateDefaultCoverTemplates()
        ExecuteBatch(StringTable.GetString(-54291019), New List(Of Object) From {patternId}, 0, False)
        CreditControllerFunctions.ReminderPattern.setReminderPatternList(CreditControllerOperations.GetReminderPatterns(companyId))
        CreditControllerFunctions.DcEmailTemplate.setEmailTemplateList(CreditControllerOperations.GetEmailTemplates(companyId))
    End Sub

    ''' <summary>
    ''' Inserts the non-agency templates for reminders 1 to 4 and for the statement, which uses
    ''' number 5. It then passes the five new ids to CreateDefaultReminderPattern and returns that
    ''' pattern's id.
    ''' </summary>
    Private Function CreateDefaultEmailTemplates() As Integer
        Dim reminder1TemplateId As Integer = InsertEmailTemplate(1, False)
        Dim reminder2TemplateId As Integer = InsertEmailTemplate(2, False)
        Dim reminder3TemplateId As Integer = InsertEmailTemplate(3, False)
        Dim reminder4TemplateId As Integer = InsertEmailTemplate(4, False)
        Dim statementTemplateId As Integer = InsertEmailTemplate(5, False)
        Return CreateDefaultReminderPattern(reminder1TemplateId, reminder2TemplateId, reminder3TemplateId, reminder4TemplateId, statementTemplateId)
    End Function

    ''' <summary>
    ''' Inserts five non-agency cover templates numbered as in CreateDefaultEmailTemplates, then
    ''' writes their ids into every pattern whose cover slots are still 0.
    ''' </summary>
    Private Sub CreateDefaultCoverTemplates()
        Dim reminder1CoverId As Integer = InsertCoverEmailTemplate(1, False)
        Dim reminder2CoverId As Integer = InsertCoverEmailTemplate(2, False)
        Dim reminder3CoverId As Integer = InsertCoverEmailTemplate(3, False)
        Dim reminder4CoverId As Integer = InsertCoverEmailTemplate(4, False)
        Dim statementCoverId As Integer = InsertCoverEmailTemplate(5, False)
        AssignCoverTemplates(reminder1CoverId, reminder2CoverId, reminder3CoverId, reminder4CoverId, statementCoverId)
    End Sub

    ''' <summary>
    ''' Find-or-insert: FindEmailTemplateId returns -1 when no matching non-cover row exists, and
    ''' only then is a new template inserted. Repeated calls for the same reminderNumber and
    ''' forAgency therefore reuse one row.
    ''' </summary>
    Private Function GetOrCreateEmailTemplate(reminderNumber As Integer, forAgency As Boolean) As Integer
        Dim templateId As Integer = FindEmailTemplateId(reminderNumber, forAgency, False)
        If templateId = -1 Then
            templateId = InsertEmailTemplate(reminderNumber, forAgency)
        End If
        Return templateId
    End Function

    ''' <summary>
    ''' Same find-or-insert as GetOrCreateEmailTemplate, but looks up and inserts cover templates
    ''' (isCover True).
    ''' </summary>
    Private Function GetOrCreateCoverTemplate(reminderNumber As Integer, forAgency As Boolean) As Integer
        Dim templateId As Integer = FindEmailTemplateId(reminderNumber, forAgency, True)
        If templateId = -1 Then
            templateId = InsertCoverEmailTemplate(reminderNumber, forAgency)
        End If
        Return templateId
    End Function

    ''' <summary>
    ''' Builds the first default pattern from freshly inserted template ids. Its four reminders fall
    ''' on day -2, 5, 15 and 30, counted from the due date. The first three go to the customer and
    ''' the last one is internal.
    ''' </summary>
    Private Function CreateDefaultReminderPattern(reminder1TemplateId As Integer, reminder2TemplateId As Integer, reminder3TemplateId As Integer, reminder4TemplateId As Integer, statementTemplateId As Integer) As Integer
        Dim reminders As List(Of CreditControllerFunctions.Reminder)
        Dim pattern As CreditControllerFunctions.ReminderPattern
        Dim status As PageState
        Dim sql As String = StringTable.GetString(-54291068)
        reminders = New List(Of CreditControllerFunctions.Reminder)()
        ' The third argument is the cover template slot; BuildDefaultReminderPattern passes a
        ' cover id in that position. 0 here is the value AssignCoverTemplates treats as unset and
        ' later fills in.
        reminders.Add(New CreditControllerFunctions.Reminder(1, reminder1TemplateId, 0, -2, CreditControllerFunctions.EmailTarget.CUSTOMER))
        reminders.Add(New CreditControllerFunctions.Reminder(2, reminder2TemplateId, 0, 5, CreditControllerFunctions.EmailTarget.CUSTOMER))
        reminders.Add(New CreditControllerFunctions.Reminder(3, reminder3TemplateId, 0, 15, CreditControllerFunctions.EmailTarget.CUSTOMER))
        reminders.Add(New CreditControllerFunctions.Reminder(4, reminder4TemplateId, 0, 30, CreditControllerFunctions.EmailTarget.INTERNAL))
        pattern = New CreditControllerFunctions.ReminderPattern()
        pattern.name = StringTable.GetString(-54291439)
        pattern.baseOn = CreditControllerFunctions.ReminderBasedOn.DUE_DATE
        pattern.reminders = reminders
        pattern.statementEmailTemplateId = statementTemplateId
        ' The shared pattern list is replaced with just this pattern before the insert. This is
        ' the list that AssignCoverTemplates walks when CreateDefaultCoverTemplates runs next.
        CreditControllerFunctions.ReminderPattern.setReminderPatternList(New List(Of CreditControllerFunctions.ReminderPattern) From {pattern})
        ' The reminders are written with JsonSettings.DefaultOptions, the same settings
        ' LoadReminderPatterns uses to read them back.
        Dim remindersJson As String = JsonConvert.SerializeObject(reminders, JsonSettings.DefaultOptions)
        Dim parameters As New List(Of Object) From {StringTable.GetString(-54291439), CreditControllerFunctions.ReminderBasedOn.DUE_DATE, remindersJson, statementTemplateId}
        ' The parameter order must match the placeholders in the insert text. A count other than 1
        ' is logged as an error; otherwise GetLimit becomes the pattern id.
        status = ExecuteBatch(sql, parameters, 0, True)
        If status.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54291441), 53211US, 0S, 0)
        Else
            pattern.id = status.GetLimit()
        End If
        ' GetLimit is returned whatever the count, and CreateReminderPatternsFor passes this value
        ' on as the pattern id.
        Return status.GetLimit()
    End Function

    ''' <summary>
    ''' If the shared list has never been set, it is loaded with companyId 0 first. Only cover ids
    ''' that are still 0 are filled, chosen by reminder position 0 to 3. For example, cover ids {0,
    ''' 17, 0, 0} with statement cover 9 become {r1, 17, r3, r4}: the statement keeps 9, and the
    ''' pattern is saved once.
    ''' </summary>
    Private Sub AssignCoverTemplates(reminder1CoverId As Integer, reminder2CoverId As Integer, reminder3CoverId As Integer, reminder4CoverId As Integer, statementCoverId As Integer)
        If CreditControllerFunctions.ReminderPattern.reminderPatternList Is Nothing Then
            CreditControllerFunctions.ReminderPattern.setReminderPatternList(LoadReminderPatterns(0))
        End If

        Dim pattern As CreditControllerFunctions.ReminderPattern
        Dim reminderIndex As Integer
        Dim patternIndex As Integer
        Dim changed As Boolean
        For patternIndex = 0 To CreditControllerFunctions.ReminderPattern.reminderPatternList.Count - 1
            changed = False
            pattern = CreditControllerFunctions.ReminderPattern.reminderPatternList(patternIndex)
            For reminderIndex = 0 To pattern.reminders.Count - 1
                ' A reminder at position 4 or later with a 0 cover id matches no Case, keeps 0,
                ' but still marks the pattern as changed.
                If pattern.reminders(reminderIndex).coverEmailTemplateId = 0 Then
                    Select Case reminderIndex
                        Case 0
                            pattern.reminders(reminderIndex).coverEmailTemplateId = reminder1CoverId
                        Case 1
                            pattern.reminders(reminderIndex).coverEmailTemplateId = reminder2CoverId
                        Case 2
                            pattern.reminders(reminderIndex).coverEmailTemplateId = reminder3CoverId
                        Case 3
                            pattern.reminders(reminderIndex).coverEmailTemplateId = reminder4CoverId
                    End Select
                    changed = True
                End If
            Next
            If pattern.statementCoverEmailTemplateId = 0 Then
                pattern.statementCoverEmailTemplateId = statementCoverId
                changed = True
            End If
            ' Only patterns that gained at least one id are written back, as updates (isNew False)
            ' under companyId 0.
            If changed Then
                SaveReminderPattern(pattern, False, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns -1 when no template matches reminderNumber, forAgency and isCover. When several rows
    ''' match, the id from the first returned row is used.
    ''' </summary>
    Private Function FindEmailTemplateId(reminderNumber As Integer, forAgency As Boolean, isCover As Boolean) As Integer
        Dim templateId As Integer = -1
        Dim sql As String = StringTable.GetString(-54291374)
        Dim parameters As New List(Of Object) From {reminderNumber, forAgency, isCover}
        Dim table As DataTable = ExecuteQuery(sql, parameters, 0)
        If table.Rows.Count >= 1 Then
            templateId = CInt(table.Rows(0)(StringTable.GetString(-54309517)))
        End If
        Return templateId
    End Function

    ''' <summary>
    ''' Assembles the insert from separate text pieces. The five base parameters must line up with
    ''' the placeholders in the values fragment. For agency templates, a column and values suffix is
    ''' appended along with reminderNumber and forAgency, in that order, so the two lists grow
    ''' together.
    ''' </summary>
    Private Function InsertEmailTemplate(reminderNumber As Integer, forAgency As Boolean) As Integer
        Dim insertStart As String = StringTable.GetString(-54291325)
        Dim columns As String = StringTable.GetString(-54291230)
        Dim values As String = StringTable.GetString(-54291652)
        Dim parameters As New List(Of Object) From {CreditControllerFunctions.DcEmailTemplate.getCustomerReminderTemplateName(reminderNumber, forAgency), CreditControllerFunctions.DcEmailTemplate.getCustomerReminderEmailSubject(reminderNumber, forAgency), CreditControllerFunctions.DcEmailTemplate.getStandardEmailHeader(), CreditControllerFunctions.DcEmailTemplate.getCustomerReminderEmailTemplateText(reminderNumber, forAgency, CreditControllerFunctions.TemplateTextKind.STANDARD), CreditControllerFunctions.DcEmailTemplate.getStandardEmailFooter()}
        If forAgency Then
            columns &= StringTable.GetString(-54291680)
            values &= StringTable.GetString(-54291704)
            parameters.Add(reminderNumber)
            parameters.Add(forAgency)
        End If
        Dim sql As String = insertStart & StringTable.GetString(-54265421) & columns & StringTable.GetString(-54291705) & values & StringTable.GetString(-54298159)
        Dim status As PageState = ExecuteBatch(sql, parameters, 0, True)
        ' A failed insert is only logged; GetLimit is still returned to GetOrCreateEmailTemplate
        ' or CreateDefaultEmailTemplates as the template id.
        If status.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54291594), 53212US, 0S, 0)
        End If
        Return status.GetLimit()
    End Function

    ''' <summary>
    ''' Mirrors InsertEmailTemplate but uses cover-specific name and text and its own column and
    ''' values lists. The sixth base parameter, True, must match the extra column in that list.
    ''' </summary>
    Private Function InsertCoverEmailTemplate(reminderNumber As Integer, forAgency As Boolean) As Integer
        Dim insertStart As String = StringTable.GetString(-54291325)
        Dim columns As String = StringTable.GetString(-54291644)
        Dim values As String = StringTable.GetString(-54291575)
        Dim parameters As New List(Of Object) From {CreditControllerFunctions.DcEmailTemplate.getCustomerReminderCoverTemplateName(reminderNumber, forAgency), CreditControllerFunctions.DcEmailTemplate.getCustomerReminderEmailSubject(reminderNumber, forAgency), CreditControllerFunctions.DcEmailTemplate.getStandardEmailHeader(), CreditControllerFunctions.DcEmailTemplate.getCustomerReminderEmailTemplateText(reminderNumber, forAgency, CreditControllerFunctions.TemplateTextKind.COVER), CreditControllerFunctions.DcEmailTemplate.getStandardEmailFooter(), True}
        If forAgency Then
            columns &= StringTable.GetString(-54291680)
            values &= StringTable.GetString(-54291704)
            parameters.Add(reminderNumber)
            parameters.Add(forAgency)
        End If
        Dim sql As String = insertStart & StringTable.GetString(-54265421) & columns & StringTable.GetString(-54291705) & values & StringTable.GetString(-54298159)
        Dim status As PageState = ExecuteBatch(sql, parameters, 0, True)
        If status.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54291458), 53235US, 0S, 0)
        End If
        Return status.GetLimit()
    End Function

    ''' <summary>
    ''' Builds, without saving, a pattern for agencies using agency templates (forAgency True),
    ''' creating any template that is missing. The day offsets default to -2, 2, 5 and 10 and are
    ''' overridden by numeric settings keyed to Globals.CurrentCompany, so the result depends on the
    ''' current company.
    ''' </summary>
    Friend Function BuildDefaultReminderPattern() As CreditControllerFunctions.ReminderPattern
        Dim pattern As New CreditControllerFunctions.ReminderPattern()
        pattern.baseOn = CreditControllerFunctions.ReminderBasedOn.DUE_DATE
        pattern.name = StringTable.GetString(-54291518)
        pattern.sendEmailsAs = CreditControllerFunctions.EmailsSentAs.EMAILS_WITH_PDF_ATTACHMENTS
        Dim firstReminderDays As Integer = -2
        Dim secondReminderDays As Integer = 2
        Dim thirdReminderDays As Integer = 5
        Dim finalReminderDays As Integer = 10
        ' Any exception while reading the four settings resets all four offsets. For example, if
        ' the first two reads succeed and the third throws, the pattern still gets -2, 2, 5 and 10
        ' rather than a mix.
        Try
            firstReminderDays = AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54291936) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            secondReminderDays = AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54291841) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            thirdReminderDays = AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54291894) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            finalReminderDays = AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54291815) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Catch ex As Exception
            firstReminderDays = -2
            secondReminderDays = 2
            thirdReminderDays = 5
            finalReminderDays = 10
        End Try
        pattern.reminders = New List(Of CreditControllerFunctions.Reminder) From {
            New CreditControllerFunctions.Reminder(1, GetOrCreateEmailTemplate(1, True), GetOrCreateCoverTemplate(1, True), firstReminderDays, CreditControllerFunctions.EmailTarget.CUSTOMER),
            New CreditControllerFunctions.Reminder(2, GetOrCreateEmailTemplate(2, True), GetOrCreateCoverTemplate(2, True), secondReminderDays, CreditControllerFunctions.EmailTarget.CUSTOMER),
            New CreditControllerFunctions.Reminder(3, GetOrCreateEmailTemplate(3, True), GetOrCreateCoverTemplate(3, True), thirdReminderDays, CreditControllerFunctions.EmailTarget.CUSTOMER),
            New CreditControllerFunctions.Reminder(4, GetOrCreateEmailTemplate(4, True), GetOrCreateCoverTemplate(4, True), finalReminderDays, CreditControllerFunctions.EmailTarget.INTERNAL)}
        pattern.statementEmailTemplateId = GetOrCreateEmailTemplate(5, True)
        pattern.statementCoverEmailTemplateId = GetOrCreateCoverTemplate(5, True)
        Return pattern
    End Function

    ''' <summary>
    ''' Each JSON column is parsed in its own Try, so one bad value falls back to a default object
    ''' without losing the rest of the row. The plain CInt, CStr and CBool conversions are not
    ''' guarded, so a null in one of those columns throws out of the whole method.
    ''' </summary>
    Friend Function LoadCcAgencies(companyId As Integer) As List(Of CreditControllerFunctions.CcAgency)
        Dim agency As CreditControllerFunctions.CcAgency
        Dim agencies As New List(Of CreditControllerFunctions.CcAgency)()
        Dim table As DataTable = ExecuteQuery(StringTable.GetString(-54291725), Nothing, companyId)
        For Each row As DataRow In table.Rows
            agency = New CreditControllerFunctions.CcAgency()
            agency.id = CInt(row(StringTable.GetString(-54309517)))
            agency.code = CStr(row(StringTable.GetString(-54267231)))
            agency.name = CStr(row(StringTable.GetString(-54309543)))
            Try
                agency.reminderPattern = JsonConvert.DeserializeObject(Of CreditControllerFunctions.ReminderPattern)(CStr(row(StringTable.GetString(-54292087))))
            Catch ex As Exception
                ' An unparsable stored pattern is replaced with BuildDefaultReminderPattern, which
                ' can insert missing agency templates as a side effect of loading.
                agency.reminderPattern = BuildDefaultReminderPattern()
            End Try
            agency.sendReminders = CBool(row(StringTable.GetString(-54291969)))
            agency.sendStatements = CBool(row(StringTable.GetString(-54291997)))
            agency.statementFrequency = CType(CInt(row(StringTable.GetString(-54292010))), CreditControllerFunctions.StatementFrequency)
            agency.sendHtmlEmails = CBool(row(StringTable.GetString(-54292431)))
            Try
                agency.externalContact = JsonConvert.DeserializeObject(Of CreditControllerFunctions.CcCustomerContact)(CStr(row(StringTable.GetString(-54292444))))
            Catch ex As Exception
                agency.externalContact = New CreditControllerFunctions.CcCustomerContact()
            End Try
            agency.useExternalContactForInternalEmails = CBool(row(StringTable.GetString(-54292470)))
            Try
                agency.internalContact = JsonConvert.DeserializeObject(Of CreditControllerFunctions.CcCustomerContact)(CStr(row(StringTable.GetString(-54292380))))
            Catch ex As Exception
                agency.internalContact = New CreditControllerFunctions.CcCustomerContact()
            End Try
            Try
                agency.accountRefs = JsonConvert.DeserializeObject(Of List(Of String))(CStr(row(StringTable.GetString(-54292406))), JsonSettings.DefaultOptions)
            Catch ex As Exception
                agency.accountRefs = New List(Of String)()
            End Try
            ' Agencies whose account reference list is empty, including those whose JSON failed to
            ' parse, are left out of the result.
            If agency.accountRefs.Count > 0 Then
                agencies.Add(agency)
            End If
        Next
        Return agencies
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one row matches agencyCode, so both no match and duplicate
    ''' codes give Nothing. The code is taken from the argument rather than the row, and unlike
    ''' LoadCcAgencies an empty accountRefs list is still returned.
    ''' </summary>
    Friend Function LoadCcAgencyByCode(agencyCode As String, companyId As Integer) As CreditControllerFunctions.CcAgency
        Dim agency As CreditControllerFunctions.CcAgency = Nothing
        Dim row As DataRow
        Dim table As DataTable
        Dim sql As String = StringTable.GetString(-54292292)
        Dim parameters As New List(Of Object) From {agencyCode}
        table = ExecuteQuery(sql, parameters, companyId)
        If table.Rows.Count = 1 Then
            row = table.Rows(0)
            agency = New CreditControllerFunctions.CcAgency()
            agency.id = CInt(row(StringTable.GetString(-54309517)))
            agency.code = agencyCode
            agency.name = CStr(row(StringTable.GetString(-54309543)))
            Try
                agency.reminderPattern = JsonConvert.DeserializeObject(Of CreditControllerFunctions.ReminderPattern)(CStr(row(StringTable.GetString(-54292087))))
            Catch ex As Exception
                agency.reminderPattern = BuildDefaultReminderPattern()
            End Try
            agency.sendReminders = CBool(row(StringTable.GetString(-54291969)))
            agency.sendStatements = CBool(row(StringTable.GetString(-54291997)))
            agency.statementFrequency = CType(CInt(row(StringTable.GetString(-54292010))), CreditControllerFunctions.StatementFrequency)
            agency.sendHtmlEmails = CBool(row(StringTable.GetString(-54292431)))
            Try
                agency.externalContact = JsonConvert.DeserializeObject(Of CreditControllerFunctions.CcCustomerContact)(CStr(row(StringTable.GetString(-54292444))))
            Catch ex As Exception
                agency.externalContact = New CreditControllerFunctions.CcCustomerContact()
            End Try
            agency.useExternalContactForInternalEmails = CBool(row(StringTable.GetString(-54292470)))
            Try
                agency.internalContact = JsonConvert.DeserializeObject(Of CreditControllerFunctions.CcCustomerContact)(CStr(row(StringTable.GetString(-54292380))))
            Catch ex As Exception
                agency.internalContact = New CreditControllerFunctions.CcCustomerContact()
            End Try
            Try
                agency.accountRefs = JsonConvert.DeserializeObject(Of List(Of String))(CStr(row(StringTable.GetString(-54292406))), JsonSettings.DefaultOptions)
            Catch ex As Exception
                agency.accountRefs = New List(Of String)()
            End Try
        End If
        Return agency
    End Function

    ''' <summary>
    ''' Reads with companyId 0 and a literal column name. The result has one entry per returned row,
    ''' or is empty when nothing matches.
    ''' </summary>
    Public Function LoadAgencyAccountRefs(agencyCode As String) As List(Of String)
        Dim accountRefs As New List(Of String)()
        Dim sql As String = StringTable.GetString(-54366371)
        Dim parameters As New List(Of Object) From {agencyCode}
        Dim table As DataTable = ExecuteQuery(sql, parameters, 0)
        For Each row As DataRow In table.Rows
            Dim accountRef As String = CStr(row("accountRef"))
            accountRefs.Add(accountRef)
        Next
        Return accountRefs
    End Function

    ''' <summary>
    ''' Nested objects are serialised with Newtonsoft's default settings, not
    ''' JsonSettings.DefaultOptions. The eleven parameters must follow the placeholder order of the
    ''' insert text. The new id is taken from GetLimit without checking the count, and the same
    ''' object is returned.
    ''' </summary>
    Friend Function SaveNewCcAgency(agency As CreditControllerFunctions.CcAgency) As CreditControllerFunctions.CcAgency
        Dim sql As String = StringTable.GetString(-54366311)
        Dim reminderPatternJson As String = JsonConvert.SerializeObject(agency.reminderPattern)
        Dim externalContactJson As String = JsonConvert.SerializeObject(agency.externalContact)
        Dim internalContactJson As String = JsonConvert.SerializeObject(agency.internalContact)
        Dim accountRefsJson As String = JsonConvert.SerializeObject(agency.accountRefs)
        Dim parameters As New List(Of Object) From {agency.code, agency.name, reminderPatternJson, agency.sendReminders, agency.sendStatements, agency.statementFrequency, agency.sendHtmlEmails, externalContactJson, agency.useExternalContactForInternalEmails, internalContactJson, accountRefsJson}
        Dim status As PageState = ExecuteBatch(sql, parameters, 0, True)
        agency.id = status.GetLimit()
        Return agency
    End Function

    ''' <summary>
    ''' Sends the same fields as SaveNewCcAgency, but code moves from first to last position, so
    ''' this statement's placeholder order differs from the insert's.
    ''' </summary>
    Friend Sub UpdateCcAgency(agency As CreditControllerFunctions.CcAgency, companyId As Integer)
        Dim sql As String = StringTable.GetString(-54366560)
        Dim reminderPatternJson As String = JsonConvert.SerializeObject(agency.reminderPattern)
        Dim externalContactJson As String = JsonConvert.SerializeObject(agency.externalContact)
        Dim internalContactJson As String = JsonConvert.SerializeObject(agency.internalContact)
        Dim accountRefsJson As String = JsonConvert.SerializeObject(agency.accountRefs)
        Dim parameters As New List(Of Object) From {agency.name, reminderPatternJson, agency.sendReminders, agency.sendStatements, agency.statementFrequency, agency.sendHtmlEmails, externalContactJson, agency.useExternalContactForInternalEmails, internalContactJson, accountRefsJson, agency.code}
        ExecuteBatch(sql, parameters, companyId, True)
    End Sub

    ''' <summary>
    ''' Reads every stored pattern for companyId. Unlike the agency loaders, the reminders JSON is
    ''' not wrapped in a Try, so one malformed value throws and no list is returned.
    ''' </summary>
    Friend Function LoadReminderPatterns(companyId As Integer) As List(Of CreditControllerFunctions.ReminderPattern)
        Dim pattern As CreditControllerFunctions.ReminderPattern
        Dim patterns As New List(Of CreditControllerFunctions.ReminderPattern)()
        Dim table As DataTable = ExecuteQuery(StringTable.GetString(-54366792), Nothing, companyId)
        For Each row As DataRow In table.Rows
            pattern = New CreditControllerFunctions.ReminderPattern()
            pattern.id = CInt(row(StringTable.GetString(-54309517)))
            pattern.name = CStr(row(StringTable.GetString(-54309543)))
            pattern.baseOn = CType(CInt(row(StringTable.GetString(-54367170))), CreditControllerFunctions.ReminderBasedOn)
            pattern.statementEmailTemplateId = CInt(row(StringTable.GetString(-54367187)))
            pattern.sendEmailsAs = CType(CInt(row(StringTable.GetString(-54367222))), CreditControllerFunctions.EmailsSentAs)
            pattern.statementCoverEmailTemplateId = CInt(row(StringTable.GetString(-54367105)))
            pattern.reminders = JsonConvert.DeserializeObject(Of List(Of CreditControllerFunctions.Reminder))(CStr(row(StringTable.GetString(-54367149))), JsonSettings.DefaultOptions)
            patterns.Add(pattern)
        Next
        Return patterns
    End Function

    ''' <summary>
    ''' The insert takes six parameters; the update takes the same six plus pattern.id last. New
    ''' patterns get their id from GetLimit, while existing ones return pattern.id unchanged. The
    ''' log message always uses pattern.id, which for a new pattern is the value held before the
    ''' insert.
    ''' </summary>
    Friend Function SaveReminderPattern(pattern As CreditControllerFunctions.ReminderPattern, isNew As Boolean, companyId As Integer) As Integer
        Dim sql As String = Nothing
        Dim patternId As Integer = 0
        Dim remindersJson As String = JsonConvert.SerializeObject(pattern.reminders, JsonSettings.DefaultOptions)
        Dim parameters As List(Of Object) = Nothing
        If isNew Then
            sql = StringTable.GetString(-54367165)
            parameters = New List(Of Object) From {pattern.name, pattern.baseOn, remindersJson, pattern.statementEmailTemplateId, pattern.sendEmailsAs, pattern.statementCoverEmailTemplateId}
        Else
            sql = StringTable.GetString(-54367455)
            parameters = New List(Of Object) From {pattern.name, pattern.baseOn, remindersJson, pattern.statementEmailTemplateId, pattern.sendEmailsAs, pattern.statementCoverEmailTemplateId, pattern.id}
        End If
        Dim status As PageState = ExecuteBatch(sql, parameters, companyId, True)
        ' The log level depends on whether exactly one row was affected, but the returned id does
        ' not.
        If status.GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54367351) & CStr(pattern.id), 27097US, 27S, companyId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54367258) & CStr(pattern.id), 27022US, 27S, companyId)
        End If
        If isNew Then
            patternId = status.GetLimit()
        Else
            patternId = pattern.id
        End If
        Return patternId
    End Function

    ''' <summary>
    ''' After one script, inserts six templates through the same insert text. Each gets a name,
    ''' template type, subject, message body, token list for that type and signature, in that order.
    ''' Sales-order and invoice variants use different subject strings. A failed insert is logged
    ''' and the remaining inserts still run.
    ''' </summary>
    Private Sub Upgrade14to35()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54367698), 53213US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54367740), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54367967), 53214US, 0S, 0)
        Dim salesOrderPdfSql As String = StringTable.GetString(-54367896)
        Dim salesOrderPdfParameters As New List(Of Object) From {StringTable.GetString(-54367749), CustomerFunctions.SalesAssistantTemplateTypes.SALES_ORDER_PDF, StringTable.GetString(-54367763), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.SALES_ORDER_PDF), Email.BuildSignature()}
        If ExecuteBatch(salesOrderPdfSql, salesOrderPdfParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54367777), 53215US, 0S, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368231), 53216US, 0S, 0)
        Dim invoicePdfSql As String = StringTable.GetString(-54367896)
        Dim invoicePdfParameters As New List(Of Object) From {StringTable.GetString(-54368148), CustomerFunctions.SalesAssistantTemplateTypes.INVOICE_PDF, StringTable.GetString(-54368148), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.INVOICE_PDF), Email.BuildSignature()}
        If ExecuteBatch(invoicePdfSql, invoicePdfParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54368166), 53217US, 0S, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368096), 53218US, 0S, 0)
        Dim coverSalesOrderSql As String = StringTable.GetString(-54367896)
        Dim coverSalesOrderParameters As New List(Of Object) From {StringTable.GetString(-54368025), CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_SALES_ORDER, StringTable.GetString(-54367763), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_SALES_ORDER), Email.BuildSignature()}
        If ExecuteBatch(coverSalesOrderSql, coverSalesOrderParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54368049), 53219US, 0S, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368507), 53218US, 0S, 0)
        Dim coverInvoiceSql As String = StringTable.GetString(-54367896)
        Dim coverInvoiceParameters As New List(Of Object) From {StringTable.GetString(-54368444), CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_INVOICE, StringTable.GetString(-54368148), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_INVOICE), Email.BuildSignature()}
        If ExecuteBatch(coverInvoiceSql, coverInvoiceParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54368337), 53219US, 0S, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368287), 53220US, 0S, 0)
        Dim internalSalesOrderSql As String = StringTable.GetString(-54367896)
        Dim internalSalesOrderParameters As New List(Of Object) From {StringTable.GetString(-54368732), CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_SALES_ORDER, StringTable.GetString(-54367763), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_SALES_ORDER), Email.BuildSignature()}
        If ExecuteBatch(internalSalesOrderSql, internalSalesOrderParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54368756), 53221US, 0S, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368702), 53220US, 0S, 0)
        Dim internalInvoiceSql As String = StringTable.GetString(-54367896)
        Dim internalInvoiceParameters As New List(Of Object) From {StringTable.GetString(-54368635), CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_INVOICE, StringTable.GetString(-54368148), Email.BuildMessageBody(True, False, Nothing), CustomerCommandProcessor.BuildTemplateTokenList(CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_INVOICE), Email.BuildSignature()}
        If ExecuteBatch(internalInvoiceSql, internalInvoiceParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54368532), 53221US, 0S, 0)
        End If
    End Sub

    ''' <summary>
    ''' Runs three logged groups of scripts (one, two and two batches) in a fixed order.
    ''' </summary>
    Private Sub Upgrade35to36()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368978), 53222US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369019), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54368956), 53223US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54368860), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54368800), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369233), 53224US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369275), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54369209), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' The two scripts run before the contact migration, which reads and updates the customer table
    ''' they touch.
    ''' </summary>
    Private Sub Upgrade61to62()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369032), 53225US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369064), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369500), 53226US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369414), Nothing, 0, False)
        AddExternalContactsToCreditControllerCustomers()
    End Sub

    ''' <summary>
    ''' Two logged scripts run in order; no data is migrated.
    ''' </summary>
    Private Sub Upgrade62to63()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369348), 53229US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369380), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369305), 53230US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369731), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Single logged script.
    ''' </summary>
    Private Sub upgrade63to64()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369670), 53231US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369714), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Single logged script.
    ''' </summary>
    Private Sub upgrade64to65()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369591), 53232US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54370009), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Runs two scripts after a single log entry. OnSchemaLoaded calls this only for versions below
    ''' 79, which is also what leaves its cover-template flag False.
    ''' </summary>
    Private Sub upgrade78to79()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54369870), 53234US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54369908), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54370245), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Runs four scripts in order after one log entry.
    ''' </summary>
    Private Sub upgrade79to80()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54370215), 53237US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54370124), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54370066), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362325), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362277), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Runs two scripts in order after one log entry.
    ''' </summary>
    Private Sub upgrade82to83()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54362214), 53238US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54362135), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362567), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Runs thirteen scripts in a fixed order, then dispatches a scheduled task under the
    ''' customer-processing module. Default cover templates are created only when
    ''' viewCreditControllerFunctionality is False, meaning the database started below version 79.
    ''' </summary>
    Private Sub Upgrade86(viewCreditControllerFunctionality As Boolean)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54362609), 53239US, 0S, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54362525), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362480), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362422), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362758), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362706), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54362654), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363109), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363055), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363149), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363535), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363493), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363843), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54363829), Nothing, 0, False)
        Dim task As New ScheduledTask(StringTable.GetString(-54319529), Nothing, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
        task.Dispatch(False, 0)
        If Not viewCreditControllerFunctionality Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54363695), 53236US, 0S, 0)
            CreateDefaultCoverTemplates()
        End If
    End Sub

    ''' <summary>
    ''' Runs three scripts with no log entry; OnSchemaLoaded calls this only below version 87.
    ''' </summary>
    Private Sub upgrade87to88()
        MyBase.ExecuteBatch(StringTable.GetString(-54364105), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54364066), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54364018), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Runs two scripts with no log entry; OnSchemaLoaded calls this only below version 88.
    ''' </summary>
    Private Sub upgrade88to89()
        MyBase.ExecuteBatch(StringTable.GetString(-54364364), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54364317), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Copies each customer's single stored email and contact name into its contact list as a
    ''' SEND_TO contact with linked 0. LinkCustomerContacts later sets linked to 1, 2 or 3 when an
    ''' address matches. In VB a Nothing string compares equal to String.Empty, so customers with
    ''' either value are skipped. Each changed customer is saved on its own.
    ''' </summary>
    Private Sub AddExternalContactsToCreditControllerCustomers()
        Dim customers As List(Of CreditControllerFunctions.CcCustomer) = LoadCreditControllerCustomersFromOldCreditControllerCustomerTable()
        For Each cccustomer As CreditControllerFunctions.CcCustomer In customers
            If cccustomer.NOTUSEDemailAddress <> String.Empty Then
                Dim customerContact As New CreditControllerFunctions.CcCustomerContact
                customerContact.emailAddress = cccustomer.NOTUSEDemailAddress
                customerContact.contactName = cccustomer.NOTUSEDcontactName
                customerContact.contactAction = CreditControllerFunctions.CcContactAction.SEND_TO
                customerContact.linked = 0
                cccustomer.customerContacts.Add(customerContact)
                SaveCcCustomerContacts(cccustomer)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only accountRef and the three contact columns are copied into each customer. CStr on a null
    ''' column throws. A customer whose contacts JSON fails to parse starts from an empty list, so
    ''' saving it writes back only the migrated contact.
    ''' </summary>
    Private Function LoadCreditControllerCustomersFromOldCreditControllerCustomerTable() As List(Of CreditControllerFunctions.CcCustomer)
        Dim customer As CreditControllerFunctions.CcCustomer
        Dim loadCustomers As New List(Of CreditControllerFunctions.CcCustomer)()
        Dim table As DataTable = ExecuteQuery("Select ID, name, code, agencyId, accountRef, emailAddress, contactName, customerContacts from CREDIT_CONTROLLER_CUSTOMERS", Nothing, 0)
        For Each row As DataRow In table.Rows
            customer = New CreditControllerFunctions.CcCustomer
            customer.accountRef = CStr(row.Item("accountRef"))
            customer.NOTUSEDemailAddress = CStr(row.Item("emailAddress"))
            customer.NOTUSEDcontactName = CStr(row.Item("contactName"))
            Try
                customer.customerContacts = JsonConvert.DeserializeObject(Of List(Of CreditControllerFunctions.CcCustomerContact))(CStr(row.Item("customerContacts")), JsonSettings.DefaultOptions)
            Catch ex As Exception
                customer.customerContacts = New List(Of CreditControllerFunctions.CcCustomerContact)
            End Try
            loadCustomers.Add(customer)
        Next
        Return loadCustomers
    End Function

    ''' <summary>
    ''' Rewrites the contacts JSON for the row matching accountRef. Exactly one affected row is
    ''' logged as information and returns early; zero or several rows fall through to the warning.
    ''' </summary>
    Friend Sub SaveCcCustomerContacts(aCustomer As CreditControllerFunctions.CcCustomer)
        Dim sqlComand As String = "Update [CREDIT_CONTROLLER_CUSTOMERS] Set customerContacts = @customerContacts WHERE accountRef = @accountRef"
        Dim contactsJson As String = JsonConvert.SerializeObject(aCustomer.customerContacts, JsonSettings.DefaultOptions)
        Dim sqlParameters As New List(Of Object) From {contactsJson, aCustomer.accountRef}
        If ExecuteBatch(sqlComand, sqlParameters, 0, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54364586) & aCustomer.accountRef & StringTable.GetString(-54301379), 53227US, 27S, 0)
            Return
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54364519) & aCustomer.accountRef & StringTable.GetString(-54301379), 53228US, 27S, 0)
    End Sub

    ''' <summary>
    ''' Matches each credit-controller contact's email against the three address fields of the
    ''' cached customer with the same account reference. Because the checks run in order, an address
    ''' equal to both E_MAIL and E_MAIL3 ends with linked 3. Contacts that match nothing keep their
    ''' earlier linked value.
    ''' </summary>
    Friend Sub LinkCustomerContacts(ByRef cache As SageDataCache2)
        Dim contact As CreditControllerFunctions.CcCustomerContact
        Dim creditCustomer As CreditControllerFunctions.CcCustomer
        Dim sageCustomer As CustomerFunctions.Customer
        Dim linked As Boolean
        Dim creditCustomers As List(Of CreditControllerFunctions.CcCustomer) = CreditControllerOperations.GetCcCustomers(True, True, 0)
        For Each creditCustomer In creditCustomers
            sageCustomer = cache.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), creditCustomer.accountRef)
            If sageCustomer IsNot Nothing Then
                linked = False
                For Each contact In creditCustomer.customerContacts
                    If contact.emailAddress = sageCustomer.E_MAIL Then
                        contact.linked = 1
                        linked = True
                    End If
                    If contact.emailAddress = sageCustomer.E_MAIL2 Then
                        contact.linked = 2
                        linked = True
                    End If
                    If contact.emailAddress = sageCustomer.E_MAIL3 Then
                        contact.linked = 3
                        linked = True
                    End If
                Next
                ' Only customers with at least one match are updated and reprocessed. A processing
                ' failure is logged and the loop moves on, while a failure in
                ' UpdateCcCustomerRecord is not caught and stops the loop.
                If linked Then
                    CreditControllerOperations.UpdateCcCustomerRecord(creditCustomer, 0)
                    Try
                        CreditControllerOperations.ProcessCcCustomer(creditCustomer)
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54364445) & creditCustomer.accountRef & StringTable.GetString(-54364875) & ex.ToString(), 53233US, 0S, 0)
                    End Try
                End If
            End If
        Next
    End Sub

End Class
