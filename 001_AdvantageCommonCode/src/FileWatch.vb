''' <summary>
''' Watches one file for last-write changes and runs a caller's action for each change that is not a
''' near repeat of the one before, either at once or through a ScheduledTask after a delay. The
''' constructor picks the handler, and both handlers share isDuplicate and the
''' lastImportCompleteTime stamp, which every event updates. Watchers go into a list shared by all
''' instances, which stopAllWatchers disposes and clears.
''' </summary>
Public Class FileWatch
    '----------------------------------------------------------------------------'
    '- Constructor --------------------------------------------------------------'
    '----------------------------------------------------------------------------'
    Private Shared watcherList = New List(Of System.IO.FileSystemWatcher)
    ''' <summary>
    ''' Optional Integers default to Nothing, which is 0: a zero delay selects onChange, and a zero
    ''' window suppresses no event unless the clock moves backwards.
    ''' </summary>
    Public Sub New(ByVal filePathToWatch As String, ByVal action As Action(Of System.IO.FileSystemEventArgs), Optional ByVal duplicateWindow As Integer = Nothing, Optional ByVal delay As Integer = Nothing)
        myAction = action
        fileDuplicateWindow = duplicateWindow
        Try
            filePathOfParent = System.IO.Path.GetDirectoryName(filePathToWatch)
            fileNameToWatch = System.IO.Path.GetFileName(filePathToWatch)
            watcher = New System.IO.FileSystemWatcher(filePathOfParent, fileNameToWatch)

            watcher.NotifyFilter = System.IO.NotifyFilters.LastWrite


            If delay = Nothing Then
                AddHandler watcher.Changed, AddressOf onChange
            Else
                fileDelay = delay
                AddHandler watcher.Changed, AddressOf onChangeWithDelay
            End If


            watcher.EnableRaisingEvents = True
            watcherList.Add(watcher)

        Catch ex As ArgumentException
            ' An ArgumentException, such as the watcher raises for a missing folder, is rethrown
            ' as a plain Exception naming the folder and file name.
            Throw New Exception("Sorry, can not import files matching ** " & fileNameToWatch & " ** because the path is not a directory: " & filePathOfParent & ". " & ex.Message)
        End Try
    End Sub
    '----------------------------------------------------------------------------'
    '- Private Variables --------------------------------------------------------'
    '----------------------------------------------------------------------------'

    Private myAction As Action(Of System.IO.FileSystemEventArgs)
    Private Function isDuplicate(ByVal currentDateTime As Date) As Boolean
        ' A default DateTime means no event has been seen, so the first event is never a
        ' duplicate.
        If lastImportCompleteTime <> Nothing Then
            ' With a 500 ms window, events at 0, 400 and 800 ms run the action only once, since
            ' each is compared with the event just before it, suppressed or not.
            If (currentDateTime - lastImportCompleteTime).TotalMilliseconds < fileDuplicateWindow Then
                Return True
            End If
        End If
        Return False
    End Function

    Private fileDelay As Integer
    Private fileDuplicateWindow As Integer
    Private lastCheckedFile As System.IO.FileSystemEventArgs
    Private filePathOfParent As String
    Private delayCall As UtilityHelpers.ScheduledTask
    Private lastImportCompleteTime As DateTime
    Private fileNameToWatch As String
    Private watcher As System.IO.FileSystemWatcher

    '----------------------------------------------------------------------------'
    '- Private Methods ----------------------------------------------------------'
    '----------------------------------------------------------------------------'

    Private Sub onChange(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim currentDateOfChangeEvent As DateTime = Date.Now


        If Not isDuplicate(currentDateOfChangeEvent) Then
            myAction.Invoke(e)
        End If


        lastImportCompleteTime = currentDateOfChangeEvent


    End Sub
    Public Sub onChanged()
        ' Reports whatever event was stored last, which a later event may have replaced, or
        ' Nothing if none has arrived.
        myAction.Invoke(lastCheckedFile)
    End Sub
    Private Sub onChangeWithDelay(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        ' Stored before the duplicate check, so even a suppressed event becomes the one a pending
        ' call reports.
        lastCheckedFile = e

        Dim currentDateOfChangeEvent As Date = Date.Now


        If Not isDuplicate(currentDateOfChangeEvent) Then
            delayCall = New UtilityHelpers.ScheduledTask(AddressOf Me.onChanged, "File Watcher Instance", fileDelay)


        End If

        lastImportCompleteTime = currentDateOfChangeEvent

    End Sub
    Public Sub stopAllWatchers()
        ' Covers watchers from every FileWatch instance, because watcherList is Shared.
        For Each item In watcherList
            item.EnableRaisingEvents = False
            item.Dispose()
        Next
        watcherList.Clear()
    End Sub

End Class
