' Runs scheduled timesheet synchronisation for the current payroll date. A two-level map groups
' TimesheetCalculator instances under a date and then a string key. RunDueEntries picks out the
' dates equal to the payroll date returned by PayrollDataAccess. For each calculator under those
' dates it synchronises employees, initialises every returned employee, and logs progress and
' failures. ToString lists the scheduled dates.
Imports System.Text

Friend NotInheritable Class EntryScheduler

    ''' <summary>
    ''' The outer key is the scheduled run date. The inner map's values are processed in its
    ''' enumeration order, and its string keys are never read here.
    ''' </summary>
    Private date_dictionary_value As Dictionary(Of Date, Dictionary(Of String, TimesheetCalculator))

    Public Sub New()

        Date_Dictionary = Nothing

    End Sub

    Friend Property Date_Dictionary As Dictionary(Of Date, Dictionary(Of String, TimesheetCalculator))
        Get
            Return Me.date_dictionary_value
        End Get
        Set(value As Dictionary(Of Date, Dictionary(Of String, TimesheetCalculator)))
            Me.date_dictionary_value = value
        End Set
    End Property

    ''' <summary>
    ''' Date_Dictionary must be assigned before calling this, because the constructor leaves it
    ''' Nothing and the loop does not check for Nothing.
    ''' </summary>
    Friend Sub RunDueEntries()

        Dim payroll_date As Date = PayrollDataAccess.GetPayrollDate()

        For Each pair As KeyValuePair(Of Date, Dictionary(Of String, TimesheetCalculator)) In Date_Dictionary

            Dim entry_date As Date = pair.Key

            ' Date equality compares the whole value, including the time of day, so a key that
            ' carries a time matches only a payroll date with exactly the same time.
            If payroll_date = entry_date Then
                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Information, ResourceStrings.GetString(-96072150) & entry_date.ToString(ResourceStrings.GetString(-96071937)), 60000, 0, 0)

                Dim scheduled_updates As Dictionary(Of String, TimesheetCalculator) = pair.Value

                For Each pair2 As KeyValuePair(Of String, TimesheetCalculator) In scheduled_updates

                    Dim calculator As TimesheetCalculator = pair2.Value

                    ' Only RecoverableException is caught, so a failing calculator is logged and
                    ' the remaining ones still run. Any other exception ends the whole run and
                    ' skips the closing log entry.
                    Try

                        If PayrollDataAccess.SynchroniseEmployees(calculator) Then

                            ' Employees are initialised only after synchronisation reports
                            ' success. A False result logs a warning that names the calculator's
                            ' period instead.
                            For Each employee_id As Integer In calculator.GetEmployeeIds()

                                TimesheetHelper.Initialize(employee_id)

                            Next

                        Else

                            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Warning, ResourceStrings.GetString(-96071984) & calculator.GetPeriodLabel() & ResourceStrings.GetString(-96072045), 60003, 0, 0)

                        End If

                    Catch recoverable_exception As AdvantageCommonCode.RecoverableException

                        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Warning, ResourceStrings.GetString(-96073361) & recoverable_exception.Message, 60001, 0, 0)

                    End Try

                Next

                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Information, ResourceStrings.GetString(-96073430) & entry_date.ToString(ResourceStrings.GetString(-96071937)), 60002, 0, 0)

            End If

        Next

    End Sub

    Public Overrides Function ToString() As String

        Dim s As New StringBuilder

        ' With no dictionary or no entries the result is an empty string. With two dates, A and B,
        ' the output is the two formatted dates joined by a slash, "A/B".
        If Date_Dictionary IsNot Nothing Then

            For Each pair As KeyValuePair(Of Date, Dictionary(Of String, TimesheetCalculator)) In Date_Dictionary

                If s.Length > 0 Then

                    s.Append("/"c)

                End If

                s.Append(pair.Key.ToString(ResourceStrings.GetString(-96073240)))

            Next

        End If

        Return s.ToString

    End Function
End Class
