Module TimesheetHelper

    Friend Sub Initialize()
    End Sub

    Friend Sub Initialize(ByVal firstValue As Integer, ByVal secondValue As Integer, ByVal description As String)
    End Sub

    ''' <summary>
    ''' Returns Nothing as written, so callers must test for Nothing before using the session.
    ''' </summary>
    Friend Function GetCurrentSession() As EntryScheduler
        Return Nothing
    End Function

    Friend Sub Initialize(ByVal value As Integer)
    End Sub

    ''' <summary>
    ''' Get the list of timesheet messages that have been recorded.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetTimesheetMessages() As List(Of HubManager.CreateTimesheetMessage)
        Return Nothing
    End Function
End Module
