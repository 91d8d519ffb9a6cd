''' <summary>
''' Represents one row of the processes table and writes it through Globals.Gateway, which must be
''' set first. Dispatch inserts a new row, and Publish updates the row whose id equals TaskId.
''' LogMessage deletes a row by id. Cancel and LogTask run SQL text fetched from StringTable with
''' TaskId as a parameter.
''' </summary>
Friend NotInheritable Class ScheduledTask

    Friend TaskId As Integer
    Friend Target As ModuleNameHelper.ModuleKind
    Friend RunAt As Date
    Friend Recurring As Boolean
    Friend LastRun As Date
    Friend Destination As String
    Friend Source As String
    Friend Queued As Boolean = False

    Public Sub New()
    End Sub

    Friend Sub New(pCode As String, pEmailTo As String, pEmailType As ModuleNameHelper.ModuleKind)
        Source = pCode
        Destination = pEmailTo
        Target = pEmailType
    End Sub

    Friend Sub New(pCode As String, pEmailTo As String, pEmailType As ModuleNameHelper.ModuleKind, pDaily As Boolean, pNextActive As Date)
        Source = pCode
        Destination = pEmailTo
        Target = pEmailType
        Recurring = pDaily
        RunAt = pNextActive
    End Sub

    Friend Function Dispatch(pRunThread As Boolean, pUserId As Integer) As ServiceState

        Dispatch = New ServiceState

        ' An unset RunAt holds the default Date value, so the task is scheduled for now.
        If RunAt = Nothing Then
            RunAt = Now()
        End If
        If Recurring = True Then
            ' For recurring tasks LastRun marks the last day on which the time of day has passed:
            ' with RunAt at 09:00, a call at 14:00 sets today and a call at 08:00 sets yesterday.
            If (New Date(Today.Year, Today.Month, Today.Day, RunAt.Hour, RunAt.Minute, RunAt.Second) <= Now()) Then 'If earlier time today
                LastRun = Today
            Else
                LastRun = Today.AddDays(-1)
            End If
        End If

        Dim lSql As String = "INSERT INTO processes " &
                             "(processData,nextActive,daily,dailyDate,code,description) " &
                             "VALUES(?,?,?,?,?,?);"
        ' Values are bound to the ? placeholders by position, so their order must match the column
        ' list.
        Dim lData As New List(Of Object) From {Target, RunAt, Recurring, LastRun, Source, Destination}
        Call Globals.Gateway.ExecuteBatch(lSql, lData, pUserId, False)

        ' Wakes the cache worker only when asked to and when its signal exists.
        If pRunThread AndAlso CacheUpdateWorker._wakeSignal IsNot Nothing Then
            CacheUpdateWorker._wakeSignal.Set()
        End If

        Dispatch.SetEnabled(True)
        Dispatch.SetStatusText("_success")
    End Function

    Friend Sub Publish(pUserId As Integer)
        Dim lSql As String = "UPDATE processes SET processData=?,nextActive=?,daily=?,dailyDate=?,code=?,description=? WHERE id=?;"
        ' TaskId comes last to fill the WHERE id=? placeholder.
        Dim lData As New List(Of Object) From {Target, RunAt, Recurring, LastRun, Source, Destination, TaskId}
        Call Globals.Gateway.ExecuteBatch(lSql, lData, pUserId, False)
    End Sub

    Friend Shared Sub LogMessage(pRecId As String)
        Dim lSql As String = "DELETE FROM processes WHERE id=?;"
        Dim lData As New List(Of Object) From {pRecId}
        Call Globals.Gateway.ExecuteBatch(lSql, lData, 0, False)
    End Sub

    Friend Sub Cancel(pUserId As Integer)
        Dim lSql As String = StringTable.GetString(-54057040)
        Dim lData As New List(Of Object) From {TaskId}
        Call Globals.Gateway.ExecuteBatch(lSql, lData, pUserId, False)
    End Sub

    Friend Shared Sub LogTask(pEmailType As ScheduledTask, pDeletedEntry As Boolean)
        Dim lSql As String = StringTable.GetString(-54057000)
        Dim lData As New List(Of Object) From {pDeletedEntry, pEmailType.TaskId}
        Call Globals.Gateway.ExecuteBatch(lSql, lData, 0, False)
    End Sub

End Class
