' Brings a database schema up to version 91 and reads and writes customer and sales-consultant
' records through the DatabaseBase query helpers. CreateSchema runs its opening batches, then sets
' SchemaVersion to 1 and calls OnSchemaLoaded, so every numbered update step runs in ascending
' order, and finally records 91. OnSchemaLoaded compares the current SchemaVersion against a
' series of thresholds and runs each step whose threshold is above it. Each step writes verbose
' log entries and either executes stored SQL batches or registers a background service as JSON
' through AddBackgroundService. The customer and consultant methods pass the caller's timeout
' straight to ExecuteQuery and ExecuteBatch.
Imports AdvantageCommonCode
Imports Newtonsoft.Json

Partial Friend NotInheritable Class SchemaUpgradeScript
    Inherits DatabaseBase

    ''' <summary>
    ''' Takes the connection string as Object and converts it with CStr before handing it to
    ''' DatabaseBase, always with False as the second base argument.
    ''' </summary>
    Friend Sub New(connectionString As Object)
        MyBase.New(CStr(connectionString), False)
    End Sub

#Region "Schema Updates"

    ''' <summary>
    ''' Builds a new schema: two logged batches, then the background services batch, then the whole
    ''' chain of update steps, ending with the version recorded as 91.
    ''' </summary>
    Protected Overrides Sub CreateSchema()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54325467), 53100, 0, 0)
        ExecuteBatch(StringTable.GetString(-54325384), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54325316), 53101, 0, 0)
        ' The literal 91 spliced into this SQL is the same value assigned to SchemaVersion at the
        ' end of this method and the highest threshold tested in OnSchemaLoaded.
        Dim sql As String = StringTable.GetString(-54325357) & CStr(91) & StringTable.GetString(-54325462)
        ExecuteBatch(sql, Nothing, 0, False)

        ' Runs ahead of every numbered update step, including the steps that register services
        ' through AddBackgroundService.
        AddBackgroundServicesTable()

        ' Version 1 makes every threshold test in OnSchemaLoaded true (1 < 2 up to 1 < 91), so a
        ' new database runs all steps in order. The assignment after the call then stores 91.
        SchemaVersion = CStr(1)
        OnSchemaLoaded()
        SchemaVersion = CStr(91)
    End Sub

    Protected Overrides Sub OnSchemaLoaded()

        ' With SchemaVersion unchanged during the run, each test compares the same starting value.
        ' Starting from 40, for example, the tests for 2 through 40 fail and every step from 41 up
        ' to 91 runs in order. Integer.Parse throws FormatException if SchemaVersion does not hold
        ' an integer string.
        If Integer.Parse(SchemaVersion) < 2 Then
            SchemaUpdate1_0_1_2()
        End If

        If Integer.Parse(SchemaVersion) < 5 Then
            SchemaUpdate1_0_1_5()
        End If

        If Integer.Parse(SchemaVersion) < 6 Then
            SchemaUpdate1_0_1_6()
        End If

        If Integer.Parse(SchemaVersion) < 14 Then
            SchemaUpdate1_0_1_14()
        End If

        If Integer.Parse(SchemaVersion) < 15 Then
            SchemaUpdate1_0_1_15()
        End If

        If Integer.Parse(SchemaVersion) < 16 Then
            SchemaUpdate1_0_1_16()
        End If
        If Integer.Parse(SchemaVersion) < 18 Then
            SchemaUpdate1_0_1_18()
        End If

        If Integer.Parse(SchemaVersion) < 22 Then
            SchemaUpdate1_0_1_22()
        End If

        If Integer.Parse(SchemaVersion) < 26 Then
            SchemaUpdate1_0_1_26()
        End If

        If Integer.Parse(SchemaVersion) < 27 Then
            SchemaUpdate1_0_1_27()
        End If

        If Integer.Parse(SchemaVersion) < 29 Then
            SchemaUpdate1_0_1_29()
        End If

        If Integer.Parse(SchemaVersion) < 31 Then
            SchemaUpdate1_0_1_31()
        End If

        If Integer.Parse(SchemaVersion) < 32 Then
            SchemaUpdate1_0_1_32()
        End If
        If Integer.Parse(SchemaVersion) < 33 Then
            SchemaUpdate1_0_1_33()
        End If
        If Integer.Parse(SchemaVersion) < 35 Then
            SchemaUpdate1_0_1_35()
        End If
        If Integer.Parse(SchemaVersion) < 36 Then
            SchemaUpdate1_0_1_36()
        End If

        If Integer.Parse(SchemaVersion) < 40 Then
            SchemaUpdate1_0_1_40()
        End If
        If Integer.Parse(SchemaVersion) < 41 Then
            SchemaUpdate1_0_1_41()
        End If
        If Integer.Parse(SchemaVersion) < 42 Then
            SchemaUpdate1_0_1_42()
        End If
        If Integer.Parse(SchemaVersion) < 43 Then
            SchemaUpdate1_0_1_43()
        End If
        If Integer.Parse(SchemaVersion) < 58 Then
            SchemaUpdate1_0_1_58()
        End If
        If Integer.Parse(SchemaVersion) < 66 Then
            SchemaUpdate1_0_1_66()
        End If
        If Integer.Parse(SchemaVersion) < 67 Then
            SchemaUpdate1_0_1_67()
        End If
        If Integer.Parse(SchemaVersion) < 69 Then
            SchemaUpdate1_0_1_69()
        End If
        If Integer.Parse(SchemaVersion) < 73 Then
            SchemaUpdate1_0_1_73()
        End If

        If Integer.Parse(SchemaVersion) < 74 Then
            ' This threshold calls SchemaUpdate1_0_1_67 again. A database starting below 67
            ' therefore runs that step twice. The second time, its ColumnExists checks can skip
            ' the guarded batches, but its last two batches run again.
            SchemaUpdate1_0_1_67()
        End If

        If Integer.Parse(SchemaVersion) < 75 Then
            SchemaUpdate1_0_1_75()
        End If
        If Integer.Parse(SchemaVersion) < 76 Then
            SchemaUpdate1_0_1_76()
        End If
        If Integer.Parse(SchemaVersion) < 77 Then
            SchemaUpdate1_0_1_77()
        End If
        If Integer.Parse(SchemaVersion) < 78 Then
            SchemaUpdate1_0_1_78()
        End If
        If Integer.Parse(SchemaVersion) < 79 Then
            SchemaUpdate1_0_1_79()
        End If
        If Integer.Parse(SchemaVersion) < 81 Then
            SchemaUpdate1_0_1_81()
        End If
        If Integer.Parse(SchemaVersion) < 84 Then
            SchemaUpdate1_0_1_84()
        End If
        ' Highest threshold; it equals the 91 that CreateSchema stores after running the chain.
        If Integer.Parse(SchemaVersion) < 91 Then
            SchemaUpdate1_0_1_91()
        End If
    End Sub

#End Region

#Region "Schema 1_0_1_2 Changes"

    ''' <summary>
    ''' Called only from CreateSchema; OnSchemaLoaded never calls it.
    ''' </summary>
    Private Sub AddBackgroundServicesTable()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54274181), 53102, 0, 0)

        ExecuteBatch(StringTable.GetString(-54274223), Nothing, 0, False)

    End Sub

    ''' <summary>
    ''' Runs one batch, then registers a background service whose second constructor argument is
    ''' False, like most registrations in this class.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_2()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54274089), 53113, 0, 0)

        ExecuteBatch(StringTable.GetString(-54274513), Nothing, 0, False)

        ' AddBackgroundService only logs a warning when the insert count is not 1, so a failed
        ' registration does not stop the remaining steps.
        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315481), False))

    End Sub
#End Region


#Region "Schema 1_0_1_5 Changes"
    ''' <summary>
    ''' Each of the two batches has its own verbose entry beforehand, so the last entry in the log
    ''' identifies the batch that was running if one throws.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_5()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54274395), 53116, 0, 0)

        ExecuteBatch(StringTable.GetString(-54274425), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54274742), 53117, 0, 0)

        ExecuteBatch(StringTable.GetString(-54274656), Nothing, 0, False)
    End Sub

#End Region

#Region "Schema 1_0_1_6 Changes"

    ''' <summary>
    ''' Registration-only step: one log entry followed by one AddBackgroundService call.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_6()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275033), 53118, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315601), False))

    End Sub

#End Region

#Region "Schema 1_0_1_14 Changes"

    Private Sub SchemaUpdate1_0_1_14()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275057), 53126, 0, 0)

        ExecuteBatch(StringTable.GetString(-54274953), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_15 Changes"

    ''' <summary>
    ''' Registration-only step with the same shape as SchemaUpdate1_0_1_6.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_15()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54274872), 53127, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315626), False))

    End Sub

#End Region

#Region "Schema 1_0_1_16 Changes"

    ''' <summary>
    ''' Registration-only step with the same shape as SchemaUpdate1_0_1_6.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_16()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275277), 53128, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315522), False))

    End Sub

#End Region


#Region "Schema 1_0_1_18 Changes"

    ''' <summary>
    ''' Registration-only step; its event id 53131 is the last in this run before the jump to 53135.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_18()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275302), 53131, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54309572), False))

    End Sub

    ''' <summary>
    ''' Executes a single stored batch with no parameters and the same 0 timeout argument that the
    ''' update steps pass. No update step in this class calls it.
    ''' </summary>
    Friend Sub InstallBackgroundService(service As BackgroundServiceManagement.BackgroundService)
        ExecuteBatch(StringTable.GetString(-54275323), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_22 Changes"

    ''' <summary>
    ''' Two batches, each preceded by its own log entry, run in this fixed order.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_22()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275216), 53135, 0, 0)

        ExecuteBatch(StringTable.GetString(-54275244), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275460), 53136, 0, 0)

        ExecuteBatch(StringTable.GetString(-54275497), Nothing, 0, False)

    End Sub
#End Region

#Region "Schema 1_0_1_26 Changes"

    ''' <summary>
    ''' Registers its service before running the batch, with a separate log entry before each
    ''' action.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_26()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275342), 53138, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315520), False))


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275363), 53139, 0, 0)

        ExecuteBatch(StringTable.GetString(-54275777), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_27 Changes"

    ''' <summary>
    ''' Writes two log entries back to back; only the second one has a batch after it.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_27()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54276044), 53140, 0, 0)


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54276067), 53141, 0, 0)

        ExecuteBatch(StringTable.GetString(-54275981), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_29 Changes"

    ''' <summary>
    ''' A single logged batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_29()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54275845), 53142, 0, 0)

        ExecuteBatch(StringTable.GetString(-54275874), Nothing, 0, False)

    End Sub

#End Region


#Region "Schema 1_0_1_31 Changes"

    ''' <summary>
    ''' Registration-only step.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_31()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284515), 53143, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315558), False))

    End Sub

#End Region

#Region "Schema 1_0_1_32 Changes"

    ''' <summary>
    ''' Like SchemaUpdate1_0_1_27, the first log entry has no action of its own, and the second
    ''' precedes the single batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_32()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284540), 53144, 0, 0)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284435), 53145, 0, 0)

        ExecuteBatch(StringTable.GetString(-54284472), Nothing, 0, False)

    End Sub


#End Region
#Region "Schema 1_0_1_33 Changes"

    ''' <summary>
    ''' Unlike the other registrations here, this service is constructed with True as its second
    ''' argument.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_33()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284324), 53146, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315464), True))


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284345), 53147, 0, 0)

        ExecuteBatch(StringTable.GetString(-54284776), Nothing, 0, False)

    End Sub


#End Region

#Region "Schema 1_0_1_35 Changes"

    ''' <summary>
    ''' A single logged batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_35()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285008), 53148, 0, 0)

        ExecuteBatch(StringTable.GetString(-54285033), Nothing, 0, False)

    End Sub


#End Region

#Region "Schema 1_0_1_36 Changes"

    ''' <summary>
    ''' A single logged batch; its event id 53148 is the same as the one SchemaUpdate1_0_1_35 uses.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_36()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284989), 53148, 0, 0)

        ExecuteBatch(StringTable.GetString(-54284890), Nothing, 0, False)

    End Sub


#End Region

#Region "Schema 1_0_1_40 Changes"

    ''' <summary>
    ''' Two batches, each preceded by its own log entry.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_40()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54284845), 53149, 0, 0)

        ExecuteBatch(StringTable.GetString(-54285266), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285119), 53150, 0, 0)

        ExecuteBatch(StringTable.GetString(-54285549), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_41 Changes"

    ''' <summary>
    ''' Registration-only step.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_41()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285408), 53151, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315979), False))

    End Sub

#End Region

#Region "Schema 1_0_1_42 Changes"

    ''' <summary>
    ''' Registration-only step.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_42()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285429), 53152, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54316024), False))

    End Sub
#End Region


#Region "Schema 1_0_1_43 Changes"

    ''' <summary>
    ''' One standalone log entry, then two batches, each with its own entry.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_43()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285326), 53153, 0, 0)


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285349), 53154, 0, 0)

        ExecuteBatch(StringTable.GetString(-54285761), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285752), 53155, 0, 0)

        ExecuteBatch(StringTable.GetString(-54285661), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_58 Changes"

    ''' <summary>
    ''' Registration-only step.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_58()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285618), 53156, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315423), False))

    End Sub

#End Region

#Region "Schema 1_0_1_66 Changes"

    ''' <summary>
    ''' A single logged batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_66()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54286039), 53157, 0, 0)

        ExecuteBatch(StringTable.GetString(-54286069), Nothing, 0, False)

    End Sub

#End Region


#Region "Schema 1_0_1_67 Changes"

    ''' <summary>
    ''' The only step that checks existing structure before running a batch, and the only one that
    ''' tolerates errors.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_67()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54286247), 53158, 0, 0)

        ' Both checks pass the same second string with different first strings. The guarded batch
        ' runs only when ColumnExists returns False, and any exception it throws is swallowed, so
        ' the step still reaches the unguarded batches below.
        If Not ColumnExists(StringTable.GetString(-54286170), StringTable.GetString(-54286195)) Then
            Try
                ExecuteBatch(StringTable.GetString(-54286202), Nothing, 0, False)

            Catch
            End Try
        End If
        If Not ColumnExists(StringTable.GetString(-54286130), StringTable.GetString(-54286195)) Then
            Try
                ExecuteBatch(StringTable.GetString(-54286548), Nothing, 0, False)

            Catch
            End Try
        End If
        ' Reuses the message string from SchemaUpdate1_0_1_40 but with its own event id, 53159.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54285119), 53159, 0, 0)

        ' These two batches have no ColumnExists guard and no Try block. An exception from either
        ' one propagates out through OnSchemaLoaded and stops the later steps.
        ExecuteBatch(StringTable.GetString(-54286481), Nothing, 0, False)

        ExecuteBatch(StringTable.GetString(-54286452), Nothing, 0, False)

    End Sub


#End Region

#Region "Schema 1_0_1_69 Changes"

    ''' <summary>
    ''' Runs two batches before its second log entry and a third one after it.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_69()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54286817), 53160, 0, 0)


        ExecuteBatch(StringTable.GetString(-54286743), Nothing, 0, False)

        ExecuteBatch(StringTable.GetString(-54286625), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54287004), 53161, 0, 0)

        ExecuteBatch(StringTable.GetString(-54286918), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_73 Changes"

    ''' <summary>
    ''' The only step that writes no log entry; it runs one batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_73()

        ExecuteBatch(StringTable.GetString(-54287306), Nothing, 0, False)

    End Sub

#End Region

    ''' <summary>
    ''' Queries by account name with the caller's timeout and always returns a Customer object,
    ''' never Nothing.
    ''' </summary>
    Friend Function LoadCustomer(accountName As String, timeout As Integer) As CustomerFunctions.Customer
        Dim newCustomer = New CustomerFunctions.Customer

        Dim row As DataRow
        Dim table As DataTable
        Dim sql As String = StringTable.GetString(-54287249)
        Dim parameters = New List(Of Object) From {accountName}
        table = ExecuteQuery(sql, parameters, timeout)
        ' Zero or several matching rows leave newCustomer with its default field values instead of
        ' raising, unlike LoadSalesConsultant.
        If table.Rows.Count = 1 Then
            row = table.Rows(0)
            ' CDec throws InvalidCastException if a balance or credit limit column holds DBNull.
            newCustomer.ACCOUNT_REF = CStr(row(StringTable.GetString(-54270762)))
            newCustomer.BALANCE = CDec(row(StringTable.GetString(-54287220)))
            newCustomer.CREDIT_LIMIT = CDec(row(StringTable.GetString(-54287110)))
        End If
        Return newCustomer

    End Function

    ''' <summary>
    ''' Sends the account ref, balance and credit limit twice in that order, so the stored SQL has
    ''' to consume six positional parameters, with this triple at positions 1 to 3 and again at 4 to
    ''' 6.
    ''' </summary>
    Friend Sub SaveCustomer(customer As CustomerFunctions.Customer, timeout As Integer)
        Dim sql As String = StringTable.GetString(-54287124)
        Dim parameters = New List(Of Object) From {customer.ACCOUNT_REF,
            customer.BALANCE, customer.CREDIT_LIMIT, customer.ACCOUNT_REF, customer.BALANCE, customer.CREDIT_LIMIT}
        ExecuteBatch(sql, parameters, timeout, False)
    End Sub

    ''' <summary>
    ''' Builds one SalesConsultant per result row, in row order. An empty table gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Friend Function GetSalesConsultants(timeout As Integer) As List(Of CustomerFunctions.SalesConsultant)
        Dim newSC As CustomerFunctions.SalesConsultant
        Dim row As DataRow
        Dim newList = New List(Of CustomerFunctions.SalesConsultant)
        Dim table As DataTable = ExecuteQuery(StringTable.GetString(-54287548), Nothing, timeout)
        For Each row In table.Rows

            newSC = New CustomerFunctions.SalesConsultant
            newSC.name = CStr(row(StringTable.GetString(-54309543)))
            newSC.initials = CStr(row(StringTable.GetString(-54287368)))
            newSC.emailAddress = CStr(row(StringTable.GetString(-54309550)))
            newList.Add(newSC)
        Next

        Return newList
    End Function

    ''' <summary>
    ''' Unlike LoadCustomer, this requires exactly one matching row and otherwise throws
    ''' RecoverableException, so Nothing is never returned.
    ''' </summary>
    Friend Function LoadSalesConsultant(initials As String, timeout As Integer) As CustomerFunctions.SalesConsultant
        Dim newSC As CustomerFunctions.SalesConsultant = Nothing
        Dim row As DataRow
        Dim table As DataTable
        Dim sql As String = StringTable.GetString(-54287383)
        Dim parameters = New List(Of Object) From {initials}
        table = ExecuteQuery(sql, parameters, timeout)
        If table.Rows.Count = 1 Then
            newSC = New CustomerFunctions.SalesConsultant
            row = table.Rows(0)
            newSC.name = CStr(row(StringTable.GetString(-54309543)))
            newSC.initials = CStr(row(StringTable.GetString(-54287368)))
            newSC.emailAddress = CStr(row(StringTable.GetString(-54309550)))
        Else
            ' Zero rows and several rows produce the same message, with the requested initials
            ' embedded between two stored strings.
            Throw New RecoverableException(StringTable.GetString(-54287844) & initials & StringTable.GetString(-54269460))
        End If

        Return newSC

    End Function
    ''' <summary>
    ''' First runs a parameterless batch, then one parameterised batch per consultant, with name,
    ''' initials and email address as positional parameters in that order. An empty list runs only
    ''' the first batch; a Nothing list throws at the For Each.
    ''' </summary>
    Friend Sub SaveSalesConsultants(salesConsultants As List(Of CustomerFunctions.SalesConsultant), timeout As Integer)
        ExecuteBatch(StringTable.GetString(-54287755), Nothing, timeout, False)
        Dim sql As String = StringTable.GetString(-54287786)
        ' Each consultant is a separate ExecuteBatch call; this method opens no transaction around
        ' the loop.
        For Each salesConsultant In salesConsultants
            Dim parameters = New List(Of Object) From {salesConsultant.name,
                                                       salesConsultant.initials,
                                                       salesConsultant.emailAddress}
            ExecuteBatch(sql, parameters, timeout, False)

        Next
    End Sub

#Region "Schema 1_0_1_75 Changes"

    ''' <summary>
    ''' Registration-only step.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_75()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54287621), 53162, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315452), False))

    End Sub

#End Region

#Region "Schema 1_0_1_76 Changes"

    ''' <summary>
    ''' Runs two logged batches and then registers a service. The event ids here run 53164, 53165,
    ''' 53163 in execution order.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_76()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54287673), 53164, 0, 0)

        ExecuteBatch(StringTable.GetString(-54288101), Nothing, 0, False)


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54287925), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54288338), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280400), 53163, 0, 0)

        AddBackgroundService(New BackgroundServiceManagement.BackgroundService(StringTable.GetString(-54315353), False))

    End Sub

#End Region

#Region "Schema 1_0_1_77 Changes"

    ''' <summary>
    ''' Runs two batches before any log entry, then repeats both batches and messages of
    ''' SchemaUpdate1_0_1_76. A database starting below 76 therefore executes those two batches
    ''' twice.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_77()
        ExecuteBatch(StringTable.GetString(-54280327), Nothing, 0, False)

        ExecuteBatch(StringTable.GetString(-54280365), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280276), 53164, 0, 0)

        ExecuteBatch(StringTable.GetString(-54288101), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54287925), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54288338), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_78 Changes"

    ''' <summary>
    ''' The first batch and message here come back at the start of SchemaUpdate1_0_1_79 and
    ''' SchemaUpdate1_0_1_81, so a database starting below 78 runs that batch three times.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_78()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280319), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280235), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280658), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280590), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_79 Changes"

    ''' <summary>
    ''' Shares its first, second and fourth batches with SchemaUpdate1_0_1_81. Only the third batch
    ''' differs between the two steps (-54280724 here, -54281341 there).
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_79()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280319), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280235), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280893), 53166, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280811), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280658), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280724), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280276), 53168, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280995), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_81 Changes"

    ''' <summary>
    ''' Same four-batch sequence and log entries as SchemaUpdate1_0_1_79, except for the third
    ''' batch.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_81()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280319), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280235), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280893), 53166, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280811), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280658), 53165, 0, 0)

        ExecuteBatch(StringTable.GetString(-54281341), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54280276), 53168, 0, 0)

        ExecuteBatch(StringTable.GetString(-54280995), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_84 Changes"

    ''' <summary>
    ''' Two batches run under a single log entry; the second starts only after the first returns.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_84()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54281500), 53163, 0, 0)

        ExecuteBatch(StringTable.GetString(-54281960), Nothing, 0, False)

        ExecuteBatch(StringTable.GetString(-54281917), Nothing, 0, False)

    End Sub

#End Region

#Region "Schema 1_0_1_91 Changes"

    ''' <summary>
    ''' Final step in the chain; two batches under one log entry.
    ''' </summary>
    Private Sub SchemaUpdate1_0_1_91()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54281750), 53164, 0, 0)

        ExecuteBatch(StringTable.GetString(-54281788), Nothing, 0, False)

        ExecuteBatch(StringTable.GetString(-54282239), Nothing, 0, False)

    End Sub

#End Region

    ''' <summary>
    ''' Inserts a key and value as two positional parameters. A count other than 1 writes a warning
    ''' containing both values instead of throwing, so the caller continues.
    ''' </summary>
    Private Sub InsertKeyValue(key As String, value As String)
        Dim sql As String = StringTable.GetString(-54282166)
        Dim parameters = New List(Of Object) From {key, value}
        If ExecuteBatch(sql, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54282099) & key & StringTable.GetString(-54322193) & value & StringTable.GetString(-54298159), 53132, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Stores a background service as its name plus a JSON document of the whole object. This is
    ''' the path all registration steps use.
    ''' </summary>
    Private Sub AddBackgroundService(service As BackgroundServiceManagement.BackgroundService)
        Dim sql As String = StringTable.GetString(-54282019)
        ' Json.NET serializes the whole service with JsonSettings.DefaultOptions. The SQL receives
        ' serviceName and this JSON as its two positional parameters, in that order.
        Dim serviceJson As String = JsonConvert.SerializeObject(service, JsonSettings.DefaultOptions)
        Dim parameters = New List(Of Object) From {service.serviceName, serviceJson}
        ' A count other than 1 only writes a warning with event id 53133, so the calling update
        ' step and the rest of the chain keep running.
        If ExecuteBatch(sql, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54282484) & service.serviceName & StringTable.GetString(-54298159), 53133, 0, 0)
        End If
    End Sub

End Class
