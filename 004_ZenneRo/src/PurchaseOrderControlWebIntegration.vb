''' <summary>
''' Pushes purchase-order tables to a web app and declares the transfer objects exchanged with it.
''' BackgroundServiceBinding.Run sends a "full" update for each name in _procsExpected the first
''' time it runs in the process, then parks its thread until it is aborted. Later changes are either
''' queued as a WebTableUpdate job by RecordOperation or sent at once by RecordLiveOperation through
''' SendTableUpdate. SendTableUpdate reads the whole table, serialises it to JSON, gzips it and
''' base64-encodes it. The remaining classes are serialisable holders whose member names become the
''' JSON keys.
''' </summary>
Friend Module PurchaseOrderControlWebIntegration

    ''' <summary>
    ''' Shared by every binding in the process and set only after the whole loop in Run finishes, so
    ''' a Run aborted part-way resends all tables the next time.
    ''' </summary>
    Private _procsUpdated As Boolean = False
    ''' <summary>
    ''' Holds the 28 table names resolved when the module initialises; Run sends one full update per
    ''' entry, in list order.
    ''' </summary>
    Private _procsExpected As List(Of String) = New List(Of String) From {StringResolver.GetString(-54351921), StringResolver.GetString(-54300836), StringResolver.GetString(-54338325), StringResolver.GetString(-54338538), StringResolver.GetString(-54352354), StringResolver.GetString(-54300850), StringResolver.GetString(-54300823), StringResolver.GetString(-54352369),
      StringResolver.GetString(-54352267), StringResolver.GetString(-54384908), StringResolver.GetString(-54300910), StringResolver.GetString(-54311163), StringResolver.GetString(-54310881), StringResolver.GetString(-54352312), StringResolver.GetString(-54352194), StringResolver.GetString(-54300763), StringResolver.GetString(-54352236), StringResolver.GetString(-54352224),
     StringResolver.GetString(-54352141), StringResolver.GetString(-54352166), StringResolver.GetString(-54300881), StringResolver.GetString(-54352583), StringResolver.GetString(-54300867), StringResolver.GetString(-54338476), StringResolver.GetString(-54385020), StringResolver.GetString(-54388754), StringResolver.GetString(-54300749), StringResolver.GetString(-54352639)}

    Friend NotInheritable Class BackgroundServiceBinding
        ''' <summary>
        ''' Kept only so Run can apply it to the service thread before any table is read.
        ''' </summary>
        Private _holder As IndexHolder

        Friend Sub New(service As BackgroundServiceManagement.BackgroundService, holder As IndexHolder)
            _holder = holder
        End Sub

        ''' <summary>
        ''' Sends every expected table to the web app once per process, then stays alive until the
        ''' service aborts the thread.
        ''' </summary>
        Friend Sub Run()
            ' Called first so every SendTableUpdate below runs under this holder's context on the
            ' service thread.
            StartupCoordinator.SetThreadContext(_holder)
            Try
                If Not _procsUpdated Then
                    For Each tableName As String In _procsExpected
                        ' No user address is set, so userEmailAddress keeps its default of Nothing
                        ' for these startup sends.
                        SendTableUpdate(New WebappMessageProcessing.WebTableUpdateJobDetails With {.tableName = tableName, .updateType = "full"})
                    Next
                    _procsUpdated = True
                End If
                ' Parks the thread with no timeout, so the only way out is the abort caught below.
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Catch ex As Threading.ThreadAbortException
                ' Logs event 21030; once this Catch ends, the runtime raises the
                ' ThreadAbortException again, so the thread still terminates.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Purchase order web integration stopping", 21030, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Queues the table's update as a WebTableUpdate job, which the scheduled-job loop sends
        ''' through SendTableUpdate.
        ''' </summary>
        Friend Shared Sub RecordOperation(updateType As String, tableName As String, userEmailAddress As Object, operation As AdvantageCommonCode.Licencing.OperationId)
            ' CStr turns Nothing into Nothing, but a DBNull or other non-convertible value throws
            ' InvalidCastException before anything is queued.
            Dim details As New WebappMessageProcessing.WebTableUpdateJobDetails With {.tableName = tableName, .updateType = updateType, .userEmailAddress = CStr(userEmailAddress)}
            ' The job payload is the JSON of details, so its field names must match whatever reads
            ' the WebTableUpdate job.
            Dim task As New ScheduledTask("WebTableUpdate", Newtonsoft.Json.JsonConvert.SerializeObject(details), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
            task.Dispatch(False, 0)
        End Sub

        ''' <summary>
        ''' Sends the table's update at once instead of queueing it.
        ''' </summary>
        Friend Shared Sub RecordLiveOperation(updateType As String, tableName As String, userEmailAddress As Object, operation As AdvantageCommonCode.Licencing.OperationId)
            ' Runs on the caller's thread; a table that cannot be read is logged by
            ' SendTableUpdate rather than thrown back to the caller.
            SendTableUpdate(New WebappMessageProcessing.WebTableUpdateJobDetails With {.tableName = tableName, .updateType = updateType, .userEmailAddress = CStr(userEmailAddress)})
        End Sub

        ''' <summary>
        ''' Reads the table's rows from the data cache and sends them as gzip-compressed, base64
        ''' encoded JSON. A table that cannot be read is logged and not sent.
        ''' </summary>
        Friend Shared Sub SendTableUpdate(details As WebappMessageProcessing.WebTableUpdateJobDetails)
            Dim rows As DataTable
            Try
                ' Brackets let names with spaces or reserved words through; for example, tableName
                ' "Order Lines" gives SELECT * FROM [Order Lines].
                rows = Globals.Database.ExecuteQuery("SELECT * FROM [" & details.tableName & "]", Nothing, 0)
            Catch ex As Exception
                ' Logs event 21031 with the query's message, then returns so a failed read sends
                ' nothing.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Cannot read table " & details.tableName & " for the web app: " & ex.Message, 21031, 0, 0)
                Return
            End Try
            ' Json.NET writes a DataTable as an array of objects, one per row, keyed by column
            ' name.
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(rows)
            ' The receiver must undo the steps in reverse order: base64-decode, gunzip, then read
            ' the bytes as UTF-8.
            Dim zipped As Byte() = WebappMessageProcessing.CompressGzip(Text.Encoding.UTF8.GetBytes(json))
            WebappMessageProcessing.SendWebTableUpdate(details, Convert.ToBase64String(zipped))
        End Sub
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PocObjectTO
        ''' <summary>
        ''' Public fields and properties are both serialised, so each member name here is a key in
        ''' the JSON.
        ''' </summary>
        Public objectName As String
        Public objectValue As String
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuditTO
        Public id As Integer
        Public poId As Integer
        Public authoriserUserId As Integer
        Public status As String
        ''' <summary>
        ''' Date values go out in Json.NET's default date format.
        ''' </summary>
        Public updateDate As Date
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderTO

        ''' <summary>
        ''' This class mixes properties and public fields, but the JSON treats both the same way, so
        ''' moving a member between the two forms leaves the keys unchanged.
        ''' </summary>
        Public Property id As Integer

        Public Property po As String

        Public Property ownerEmailAddress As String

        Public Property name As String

        Public raisedByName As String

        Public raisedByEmailAddress As String

        Public status As String

        Public awaitingAuthorisationInGroup As Integer

        Public updateDate As Date

        ''' <summary>
        ''' The upper-case name is carried into the JSON key exactly as written.
        ''' </summary>
        Public ORDER_NUMBER As Integer
        Public raisedInTeam As Integer
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PocSettingsTO

        ''' <summary>
        ''' A single string that carries all global settings.
        ''' </summary>
        Public globalSettings As String

    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuthorisationGroupTO

        Public id As Integer
        Public parentGroup As Integer
        Public groupInfo As String
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuthoriserTO

        ''' <summary>
        ''' Renaming any of these members changes the keys the other side receives.
        ''' </summary>
        Public userEmailAddress As String
        Public groupId As Integer
        Public authorisationLimit As Integer
        Public active As Boolean
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoEmailTemplateTO

        Public id As Integer
        Public templateType As Integer
        Public name As String
        Public subject As String
        Public header As String
        ''' <summary>
        ''' The html body is kept separate from header and footer.
        ''' </summary>
        Public html As String
        Public footer As String
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderUserRightsTO

        Public Property id As Integer

        Public Property emailAddress As String

        Public Property restrictions As String

        ''' <summary>
        ''' An integer, like groupId on PurchaseOrderAuthoriserTO.
        ''' </summary>
        Public Property authorisationGroup As Integer
    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoDeliveryTO

        Public Property id As Integer

        Public Property poId As Integer

        Public Property lineNumber As Integer

        ''' <summary>
        ''' One record covers a single line of a purchase order, identified by poId and lineNumber.
        ''' </summary>
        Public Property delivered As Boolean

    End Class

    <Serializable()>
    <Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoDeliveryAuditTO

        Public id As Integer
        Public poId As Integer
        Public lineNumber As Integer
        Public deliveryOrCorrection As String
        ''' <summary>
        ''' Decimal, so fractional quantities keep their exact value.
        ''' </summary>
        Public quantity As Decimal
        Public comment As String
        Public userId As Integer
        Public updateDate As Date
    End Class

End Module
