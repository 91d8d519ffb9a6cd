''' <summary>
''' A timesheet entry waiting to be written; TimesheetHelper.GetTimesheetMessages lists them.
''' </summary>
<Serializable>
Public Class CreateTimesheetMessage
End Class
