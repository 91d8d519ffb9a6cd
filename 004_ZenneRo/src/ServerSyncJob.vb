Imports AdvantageCommonCode

Friend NotInheritable Class ServerSyncJob


    ''' <summary>
    ''' Rebuild reporting related caches for the product specified.
    ''' </summary>
    ''' <param name="p_productId">The product name to rebuild reporting caches for.</param>
    Friend Shared Sub FlushAll(p_productId As String)
        ' Each report kind runs until it has no rows left or a batch fails, then the next kind
        ' starts.
        ProcessUntilDone(p_productId, StringTable.GetString(-54356468))
        ProcessUntilDone(p_productId, StringTable.GetString(-54321340))
        ProcessUntilDone(p_productId, StringTable.GetString(-54321423))
    End Sub

    ''' <summary>
    ''' Rebuilds all reports with the same reportIdent in the cache for the product specified. Logs all errors generated.
    ''' </summary>
    ''' <param name="p_productId">The product name to rebuild reporting caches for.</param>
    ''' <param name="p_reportIdent">The report id of the caches to be rebuilt.</param>
    Friend Shared Sub ProcessUntilDone(p_productId As String, p_reportIdent As String)

        ' ProcessNextBatch also returns False on any error, so a failing batch ends the loop
        ' instead of retrying it forever.
        While ProcessNextBatch(p_productId, p_reportIdent)

        End While

    End Sub

    ''' <summary>
    ''' Rebuilds all reports with the same reportIdent in the cache for the product specified. Logs all errors generated.
    ''' </summary>
    ''' <param name="p_productId">The product name to rebuild reporting caches for.</param>
    ''' <param name="p_reportIdent">The report id of the caches to be rebuilt.</param>
    ''' <returns>Boolean signaling whether or not there are more rows to be loaded or updated into the cache. True = More rows need to be cached, False otherwise</returns>
    Private Shared Function ProcessNextBatch(p_productId As String, p_reportIdent As String) As Boolean

        Dim l_ukRows As New Dictionary(Of String, String)
        Dim l_sqly As String = Nothing
        Select Case p_reportIdent
            Case StringTable.GetString(-54356468)
                ' The trailing 100 sets how many rows one batch reads.
                l_sqly = StringTable.GetString(-54356357) & p_productId & StringTable.GetString(-54356396) & 100
            Case StringTable.GetString(-54321340)
                l_sqly = StringTable.GetString(-54356357) & p_productId & StringTable.GetString(-54356312) & 100
            Case StringTable.GetString(-54321423)
                l_sqly = StringTable.GetString(-54356357) & p_productId & StringTable.GetString(-54356338) & 100
        End Select

        Dim l_dt As DataTable = Globals.Database.ExecuteQuery(l_sqly, Nothing, 0)
        If l_dt.Rows.Count = 0 Then
            Return False
        End If

        Dim l_keys As New List(Of String)

        For Each row As DataRow In l_dt.Rows
            ' A key repeated within one batch makes Dictionary.Add throw here, outside the Try, so
            ' the exception reaches the caller.
            l_ukRows.Add(CStr(row(StringTable.GetString(-54378178))), CStr(row(StringTable.GetString(-54347243))))
            l_keys.Add(CStr(row(StringTable.GetString(-54356256))))
        Next

        Try

            ' Rows are marked done only after the send returns. If the send throws, the update
            ' below is skipped and the rows are read again on a later run.
            Call SendCacheRows(l_ukRows, p_productId, p_reportIdent)

            Select Case p_reportIdent
                Case StringTable.GetString(-54356468)
                    l_sqly = StringTable.GetString(-54267944) & p_productId & StringTable.GetString(-54356271) & String.Join(StringTable.GetString(-54370969), l_keys) & StringTable.GetString(-54298159)
                Case StringTable.GetString(-54321340)
                    l_sqly = StringTable.GetString(-54267944) & p_productId & StringTable.GetString(-54356734) & String.Join(StringTable.GetString(-54370969), l_keys) & StringTable.GetString(-54298159)
                Case StringTable.GetString(-54321423)
                    l_sqly = StringTable.GetString(-54268351) & p_productId & StringTable.GetString(-54356666) & String.Join(StringTable.GetString(-54370969), l_keys) & StringTable.GetString(-54298159)
            End Select

            DirectCast(Globals.Database, DatabaseBase).ExecuteBatch(l_sqly, Nothing, 0, False)

            ' True only means this batch finished. The loop stops when a query returns no rows.
            Return True
        Catch ex As RecoverableException
            ' A RecoverableException stops this report kind without being logged.
            Return False
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error],
                                    StringTable.GetString(-54356592) & ex.ToString,
                                    59114, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serializes the cached rows to json and posts them to the web application.
    ''' </summary>
    ''' <param name="p_ukRows"></param>
    ''' <param name="p_productId"></param>
    Private Shared Sub SendCacheRows(p_ukRows As Dictionary(Of String, String), p_productId As String, p_reportIdent As String)
        Dim l_settings As New Newtonsoft.Json.JsonSerializerSettings With {
                .DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Local,
                .DateFormatString = StringTable.GetString(-54356512),
                .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            }

        l_settings.ContractResolver = New ZenneRo.DataCacheClasses.ArrayContractResolver

        Dim l_ukData As String = Newtonsoft.Json.JsonConvert.SerializeObject(
            p_ukRows,
            Newtonsoft.Json.Formatting.None,
            l_settings
        )

        ' Empty output is logged but still posted below.
        If String.IsNullOrEmpty(l_ukData) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error],
                                    StringTable.GetString(-54356531) & p_productId & StringTable.GetString(-54356967) & p_ukRows.Count & StringTable.GetString(-54318096),
                                    59115, 0, 0)
        End If

        ZenneRo.WebappMessageProcessing.PostDataToWebapp(p_productId, l_ukData, p_reportIdent)
    End Sub

End Class
