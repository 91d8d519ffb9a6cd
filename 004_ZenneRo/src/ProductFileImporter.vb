Imports AdvantageCommonCode
Imports ZenneRo.DralaNixIntegrationService

''' <summary>
''' Product files from the supplier's production folder: a CSV file whose product codes (column
''' "Code", as in the delivery documents) are all set up is archived; otherwise it goes to the error
''' folder and each missing code is logged.
''' </summary>
Friend Module ProductFileImporter

    Friend Sub Execute()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Product file import begun", 37590, 0, 0)
        Try
            For Each file As String In FileHelper.getFiles(GetFolderRootPath(WatchFolder.SUPPLIER_PRODUCTION), FileHelper.SortType.DateAscending, Nothing, New List(Of String) From {".csv"})
                Dim allFound As Boolean = True
                For Each row As DataRow In FileHelper.importToDataTable(file).Rows
                    Dim stockCode As String = row("Code").ToString()
                    If Globals.Database.FindFirstRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), StringTable.GetString(-54310164), stockCode) Is Nothing Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Product code " & stockCode & " in " & file & " is not set up", 37591, 0, 0)
                        allFound = False
                    End If
                Next
                If allFound Then
                    MoveToArchive(WatchFolder.SUPPLIER_PRODUCTION, file)
                Else
                    MoveToErrorFolder(WatchFolder.SUPPLIER_PRODUCTION, file)
                End If
            Next
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Product file import error: " & ex.ToString(), 37592, 0, 0)
        End Try
    End Sub

End Module
