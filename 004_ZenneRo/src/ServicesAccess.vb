' Holds a three-field transfer record and a schedule of timesheet summaries grouped by run time
' and a string key. TransferRecord exposes each field through a same-named Function/Sub pair
' acting as getter and setter. BatchIndex.ProcessDueBatches reads the payroll date from
' PayrollDataGateway and handles only the batch whose key equals it. For each summary in that
' batch, it checks the company mapping and then runs TimesheetCosting for every line id. Start,
' failure and finish are written to the event log.
Imports AdvantageCommonCode

Friend NotInheritable Class TransferRecord
    Inherits TransferObject

    Private m_RecordId As Guid
    Private m_CreatedAt As DateTime
    Private m_StatusCode As Short

    Public Sub New()
    End Sub

    Public Function RecordId() As Guid
        Return m_RecordId
    End Function

    Public Sub RecordId(
                      ByVal value As Guid)

        m_RecordId = value
    End Sub

    Public Function CreatedAt() As DateTime
        Return m_CreatedAt
    End Function

    Public Sub CreatedAt(
                      ByVal value As DateTime)

        m_CreatedAt = value
    End Sub

    Public Function StatusCode() As Short
        Return m_StatusCode
    End Function

    Public Sub StatusCode(
                      ByVal value As Short)

        m_StatusCode = value
    End Sub

End Class

Friend NotInheritable Class BatchIndex

    ''' <summary>
    ''' Outer key is the scheduled run time; the inner dictionary maps a string key to the summary
    ''' processed for that run.
    ''' </summary>
    Private m_Batches As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary))

    Public Sub New()
        ' Starts as Nothing, so Batches must be assigned before ProcessDueBatches, which
        ' enumerates it without a null check; ToString does check.
        Batches(Nothing)
    End Sub

    Friend Function Batches() As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary))
        Return m_Batches
    End Function

    Friend Sub Batches(
                           ByVal value As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary)))

        m_Batches = value
    End Sub

    Friend Sub ProcessDueBatches()

        Dim summary As TimesheetSummary
        Dim processdate As DateTime = PayrollDataGateway.GetPayrollDate()

        For Each assignment As KeyValuePair(Of DateTime, Dictionary(Of String, TimesheetSummary)) In Batches()

            Dim scheduletime As DateTime = assignment.Key

            ' Exact DateTime equality including the time part; a key of 08:00:00 does not match a
            ' payroll date of 08:00:01.
            If processdate = scheduletime Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54514469) & scheduletime.ToString(StringTable.GetString(-54383628)), 60000US, 0S, 0)

                Dim execsets As Dictionary(Of String, TimesheetSummary) = assignment.Value

                For Each execset As KeyValuePair(Of String, TimesheetSummary) In execsets

                    summary = execset.Value

                    Try

                        ' A failed mapping check logs an error and skips every line of that
                        ' summary, then moves on to the next one.
                        If PayrollDataGateway.ValidateCompanyMapping(summary) Then

                            For Each lineid As Integer In summary.GetLineIds()
                                TimesheetCosting.ExecuteWithLog(lineid)
                            Next

                        Else

                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54514898) & summary.GetSheetName() & StringTable.GetString(-54514845), 60003US, 0S, 0)

                        End If

                    Catch ex As RecoverableException

                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54514769) & ex.Message, 60001US, 0S, 0)

                    End Try

                Next

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54514712) & scheduletime.ToString(StringTable.GetString(-54383628)), 60002US, 0S, 0)

            End If

        Next

    End Sub

    Public Overrides Function ToString() As String

        Dim retstr As New Text.StringBuilder

        If Batches() IsNot Nothing Then

            For Each tak As KeyValuePair(Of DateTime, Dictionary(Of String, TimesheetSummary)) In Batches()
                ' The slash goes only between keys, so two keys give "A/B" and an empty or Nothing
                ' dictionary gives "".
                If retstr.Length > 0 Then
                    retstr.Append("/"c)
                End If
                retstr.Append(tak.Key.ToString(StringTable.GetString(-54303642)))
            Next

        End If

        Return retstr.ToString

    End Function

End Class
