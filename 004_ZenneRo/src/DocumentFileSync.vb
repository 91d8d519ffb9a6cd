' Bridges the program to a late-bound session object: every call to it goes through CallByName
' with member names taken from StringTable, so member names and argument types are checked only at
' run time. BuildRequest and BuildIndexedRequest fetch a named object from the session handle,
' position it by criteria or by index, classify it through ResolveConstant, and return a
' LookupResult. ValidateRequest and ExecuteRequest then act on that result according to its
' category and step kind. GetIntegerResult and GetPropertyValue read single values from records,
' and AnyItemsMatch scans one collection for entries passing two field tests. Separately, the copy
' routines move the files in syncFiles between two configured folders, and GetDataPath builds file
' paths from a per-company or site folder.
Imports System.IO
Imports AdvantageCommonCode
Imports ZenneRo.Constants

Friend Module DocumentFileSync

    ''' <summary>
    ''' File names copied by CopyFilesFromSource and CopyFilesToSource; each entry is joined to a
    ''' folder with the separator string, so entries are bare names relative to that folder.
    ''' </summary>
    Private syncFiles As New List(Of String) From {StringTable.GetString(-54057452), StringTable.GetString(-54347828), StringTable.GetString(-54057466), StringTable.GetString(-54327173), StringTable.GetString(-54326836), StringTable.GetString(-54327473), StringTable.GetString(-54327462), StringTable.GetString(-54277569), StringTable.GetString(-54057367), StringTable.GetString(-54057382), StringTable.GetString(-54057286), StringTable.GetString(-54057300), StringTable.GetString(-54057327), StringTable.GetString(-54057342), StringTable.GetString(-54057225), StringTable.GetString(-54057256), StringTable.GetString(-54057267), StringTable.GetString(-54057676), StringTable.GetString(-54349793), StringTable.GetString(-54403962), StringTable.GetString(-54057707), StringTable.GetString(-54276430), StringTable.GetString(-54276544), StringTable.GetString(-54057605), StringTable.GetString(-54348272), StringTable.GetString(-54406636), StringTable.GetString(-54349810), StringTable.GetString(-54055243), StringTable.GetString(-54349711), StringTable.GetString(-54057619), StringTable.GetString(-54349725), StringTable.GetString(-54414420), StringTable.GetString(-54349739), StringTable.GetString(-54425829), StringTable.GetString(-54057646), StringTable.GetString(-54057657), StringTable.GetString(-54057560), StringTable.GetString(-54349671), StringTable.GetString(-54522162), StringTable.GetString(-54474332), StringTable.GetString(-54347303), StringTable.GetString(-54347273), StringTable.GetString(-54349587), StringTable.GetString(-54057573), StringTable.GetString(-54303575), StringTable.GetString(-54057476), StringTable.GetString(-54057503), StringTable.GetString(-54057518), StringTable.GetString(-54057534), StringTable.GetString(-54057934), StringTable.GetString(-54303559), StringTable.GetString(-54057950), StringTable.GetString(-54332731), StringTable.GetString(-54057961), StringTable.GetString(-54332720), StringTable.GetString(-54055997), StringTable.GetString(-54358224), StringTable.GetString(-54349618), StringTable.GetString(-54349602), StringTable.GetString(-54057865), StringTable.GetString(-54057896), StringTable.GetString(-54358238), StringTable.GetString(-54413622), StringTable.GetString(-54523575), StringTable.GetString(-54348789), StringTable.GetString(-54358268)}

    ''' <summary>
    ''' Maps an object name to a numeric code, then groups that code into a NumericConstants
    ''' category on a new ConstantHolder; both request builders use it to decide how success is
    ''' judged.
    ''' </summary>
    Friend Function ResolveConstant(ByVal objectName As String, record As Object) As ConstantHolder
        Dim objectType = 0
        ' Names with a case below get a fixed code without touching the record; any other name
        ' takes its code from a property read on the record itself.
        Select Case objectName
            Case StringTable.GetString(-54404425)
                objectType = 1405
            Case StringTable.GetString(-54351921)
                objectType = 1520
            Case StringTable.GetString(-54300922)
                objectType = 1410
            Case StringTable.GetString(-54327749)
                objectType = 1420
            Case StringTable.GetString(-54057907)
                objectType = 1425
            Case StringTable.GetString(-54057813)
                objectType = 1430
            Case StringTable.GetString(-54352267)
                objectType = 1440
            Case StringTable.GetString(-54385316)
                objectType = 1450
            Case StringTable.GetString(-54300910)
                objectType = 1460
            Case StringTable.GetString(-54310881)
                objectType = 1470
            Case StringTable.GetString(-54352194)
                objectType = 1472
            Case StringTable.GetString(-54352166)
                objectType = 1475
            Case StringTable.GetString(-54300881)
                objectType = 1480
            Case StringTable.GetString(-54300867)
                objectType = 1490
            Case StringTable.GetString(-54352623)
                objectType = 1500
            Case StringTable.GetString(-54300749)
                objectType = 1510
            Case StringTable.GetString(-54352639)
                objectType = 6
            Case Else
                ' CInt throws if the property value is not convertible, so an unrecognised name
                ' needs a record exposing a numeric code.
                objectType = CInt(CallByName(record, StringTable.GetString(-54057829), CallType.Get))
        End Select

        Dim holder As New ConstantHolder
        ' SetLayout receives the raw code before it is grouped, so it sees values such as 1405 as
        ' well as small codes read from the record.
        holder.SetLayout(objectType)

        ' Example: a name matching the -54352639 entry gives code 6, which falls in the Header
        ' group; 1520 lands in Record, while 1405 through 1510 all land in Setup.
        Select Case objectType
            Case 0, 1, 4, 7, 8, 9, 10, 11, 17, 18, 19, 20, 21, 22, 23, 25, 28, 31, 32, 34, 35, 38, 43, 46, 48, 49, 50, 51, 52, 53, 54, 56, 58, 60, 62, 64, 66, 68, 70, 101, 104, 1520
                holder.SetNumeric(NumericConstants.Record)
            Case 2, 5, 13, 14, 15, 16, 26, 29, 33, 39, 40, 44, 55, 57, 59, 61, 63, 65, 67, 69, 71
                holder.SetNumeric(NumericConstants.Transaction)
            Case 3, 6, 27, 30, 37
                holder.SetNumeric(NumericConstants.Header)
            Case 12, 36
                holder.SetNumeric(NumericConstants.Lookup)
            Case 1405, 1410, 1420, 1425, 1430, 1440, 1450, 1460, 1470, 1472, 1475, 1480, 1490, 1500, 1510
                holder.SetNumeric(NumericConstants.Setup)
            ' A code outside every list, for instance 99 read from the record, ends the lookup
            ' with a FatalException whose message carries the object name; the holder is not
            ' returned in that case.
            Case Else
                holder.SetNumeric(NumericConstants.Record)
                Throw New FatalException(StringTable.GetString(-54057848) & objectName)
        End Select

        Return holder
    End Function

    ''' <summary>
    ''' Returns True when at least one entry of a session collection has a zero value in one field
    ''' and a value in a second field that differs from a configured setting.
    ''' </summary>
    Friend Function AnyItemsMatch() As Boolean
        ' New Integer starts the counter at 0.
        Dim matchCount = New Integer
        Dim records As Object = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54057747), CallType.Get, StringTable.GetString(-54057754))
        ' The method is invoked with 0 before the count is read; the loop then positions the
        ' collection by index from 1 up to that count.
        CallByName(records, StringTable.GetString(-54333131), CallType.Method, 0)

        Dim recordCount As Integer = CInt(CallByName(records, StringTable.GetString(-54304348), CallType.Get))

        ' When the count is 0 or less the loop body never runs and the function returns False.
        For index As Integer = 1 To recordCount

            CallByName(records, StringTable.GetString(-54276976), CallType.Method, index)

            ' Both tests read through the same fields-collection chain used by GetPropertyValue;
            ' these are late-bound comparisons of Object values against 0 and against the setting.
            If CallByName(CallByName(CallByName(records, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54057770)), StringTable.GetString(-54304304), CallType.Get) = 0 AndAlso
               Not (CallByName(CallByName(CallByName(records, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54058183)), StringTable.GetString(-54304304), CallType.Get) = Settings.getValue(StringTable.GetString(-54040661))) Then
                matchCount += 1
            End If
        Next

        ' Called once after the scan, then the local reference is dropped.
        CallByName(records, StringTable.GetString(-54415051), CallType.Method)
        records = Nothing
        Return matchCount > 0
    End Function

    ''' <summary>
    ''' Copies every listed file that exists in the site folder into a folder built from a second
    ''' setting plus a fixed suffix.
    ''' </summary>
    Friend Sub CopyFilesFromSource()

        Dim path As String = Settings.getValue(StringTable.GetString(-54407179)) & StringTable.GetString(-54058200)
        Dim siteFolder As String = Settings.getValue(StringTable.GetString(-54327060))
        ' The target folder is created first so File.Copy has somewhere to write;
        ' CopyFilesToSource does not create the site folder.
        If Not IO.Directory.Exists(path) _
        Then
            IO.Directory.CreateDirectory(path)
        End If

        For Each theFile In syncFiles
            CopyFile(theFile, siteFolder, path)
        Next

    End Sub

    ''' <summary>
    ''' Reverse of CopyFilesFromSource: the same list and the same two folders, with source and
    ''' target swapped.
    ''' </summary>
    Friend Sub CopyFilesToSource()

        Dim path As String = Settings.getValue(StringTable.GetString(-54407179)) & StringTable.GetString(-54058200)
        Dim siteFolder As String = Settings.getValue(StringTable.GetString(-54327060))
        For Each theFile In syncFiles
            CopyFile(theFile, path, siteFolder)
        Next

    End Sub

    ''' <summary>
    ''' Copies one file when it exists in the source folder; a missing source file is skipped
    ''' silently.
    ''' </summary>
    Private Sub CopyFile(ByVal fileName As String, sourceFolder As String, targetFolder As String)
        If IO.File.Exists(sourceFolder & StringTable.GetString(-54300513) & fileName) Then
            ' File.Copy without the overwrite flag throws if the target exists, so an existing
            ' target is deleted first.
            If IO.File.Exists(targetFolder & StringTable.GetString(-54300513) & fileName) Then
                IO.File.Delete(targetFolder & StringTable.GetString(-54300513) & fileName)

            End If
            IO.File.Copy(sourceFolder & StringTable.GetString(-54300513) & fileName, targetFolder & StringTable.GetString(-54300513) & fileName)
        End If

    End Sub

    ''' <summary>
    ''' Uses Lenient mode, so no success check runs, but a record that is not found still raises
    ''' ReportDataException from BuildRequest.
    ''' </summary>
    Friend Function GetIntegerResult(ByVal objectName As String, criteria As Dictionary(Of String, String)) As Integer
        Return CInt(CallByName(BuildRequest(objectName, criteria, SearchMode.Lenient).GetRecord(), StringTable.GetString(-54058210), CallType.Get))
    End Function


    ''' <summary>
    ''' Reads one field value from a record through its fields collection; any failure becomes a
    ''' FatalException naming the field, the product code and the original exception text.
    ''' </summary>
    Friend Function GetPropertyValue(ByVal record As Object, fieldName As String) As Object
        Dim value As Object = Nothing
        Try
            value = CallByName(CallByName(CallByName(record, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, fieldName), StringTable.GetString(-54304304), CallType.Get)
        Catch ex As Exception
            Throw New FatalException(StringTable.GetString(-54058229) & fieldName & StringTable.GetString(-54058134) & CStr(SageAccountsSession.GetProductCode()) & StringTable.GetString(-54058109) & ex.ToString())
        End Try

        Return value
    End Function


    ''' <summary>
    ''' Fetches the named object from the session, positions it, classifies it and returns a
    ''' LookupResult holding the record; it throws instead of returning whenever the object cannot
    ''' be fetched, no record is found, or a Strict check fails.
    ''' </summary>
    Friend Function BuildRequest(ByVal objectName As String, criteria As Dictionary(Of String, String), mode As SearchMode) As LookupResult
        Dim result As New LookupResult
        result.SetName(objectName)

        Dim record As Object = Nothing
        Try
            ' The object name is passed as the argument of a session property, so a bad name fails
            ' here and is logged, then reported as ReportDataException.
            record = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54058014), CallType.Get, objectName)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, ex.Message, 0, 0, 0)
            Throw New ReportDataException(StringTable.GetString(-54058017) & objectName & StringTable.GetString(-54301379))
        End Try

        Dim found As Boolean = False
        ' With no criteria the first entry, index 1, is taken; otherwise each criterion is written
        ' into the field named by its key before searching.
        If criteria.Count = 0 Then
            If CBool(CallByName(record, StringTable.GetString(-54276976), CallType.Get, 1)) Then
                found = True
            End If
        Else
            Try
                For Each entry In criteria
                    ' CallType.Let assigns entry.Value to the field's value property, matching the
                    ' read path in GetPropertyValue.
                    CallByName(CallByName(CallByName(record, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, entry.Key), StringTable.GetString(-54304304), CallType.Let, entry.Value)
                Next
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, ex.Message, 0, 0, 0)
                Throw New ReportDataException(StringTable.GetString(-54058451) & criteria.ToDebugString() & StringTable.GetString(-54315015) & objectName & StringTable.GetString(-54301379))
            End Try

            ' The search is run with False as its argument, and its Boolean result decides whether
            ' a record was found.
            If CBool(CallByName(record, StringTable.GetString(-54304308), CallType.Get, False)) Then
                found = True
            End If

        End If

        If found Then
            result.SetConstant(ResolveConstant(objectName, record))
            ' Succeeded starts False; only the Strict branch can set it, so in Lenient mode it
            ' stays False.
            result.SetSucceeded(False)
            Select Case mode
                Case SearchMode.Strict
                    Select Case result.GetConstant().GetNumeric()
                        Case NumericConstants.Record, NumericConstants.Transaction, NumericConstants.Header, NumericConstants.Lookup
                            ' For the four record-like categories success comes from a property
                            ' indexed by another integer property of the same record, and the step
                            ' kind becomes Indexed.
                            result.SetSucceeded(CBool(CallByName(record, StringTable.GetString(-54418699), CallType.Get, CInt(CallByName(record, StringTable.GetString(-54326900), CallType.Get)))))
                            result.SetStepKind(StepKind.Indexed)

                        ' Posting and Update categories always count as successful, with a Direct
                        ' step kind.
                        Case NumericConstants.Posting, NumericConstants.Update
                            result.SetSucceeded(True)
                            result.SetStepKind(StepKind.Direct)

                        Case NumericConstants.Setup, NumericConstants.Other
                            result.SetSucceeded(CBool(CallByName(record, StringTable.GetString(-54413264), CallType.Get)))
                            result.SetStepKind(StepKind.Direct)
                    End Select

                ' Lenient mode skips every check and leaves the step kind unset.
                Case SearchMode.Lenient
            End Select

            ' Or evaluates both sides; the record is stored when the Strict check passed or in any
            ' Lenient request.
            If result.GetSucceeded() Or mode = SearchMode.Lenient Then
                result.SetRecord(record)
            Else
                ' A Strict failure is written to the event log and then thrown with the same
                ' message, which includes the criteria via ToDebugString.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54058371) & objectName & StringTable.GetString(-54058400) & criteria.ToDebugString() & StringTable.GetString(-54058402), 0, 0, 0)
                Throw New ReportDataException(StringTable.GetString(-54058371) & objectName & StringTable.GetString(-54058400) & criteria.ToDebugString() & StringTable.GetString(-54058402))
            End If
        Else
            ' Not found: the logged and thrown messages use different leading table entries but
            ' the same object name and criteria.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54058418) & objectName & StringTable.GetString(-54058400) & criteria.ToDebugString() & StringTable.GetString(-54058402), 0, 0, 0)
            Throw New ReportDataException(StringTable.GetString(-54058316) & objectName & StringTable.GetString(-54058400) & criteria.ToDebugString() & StringTable.GetString(-54058402))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same flow as BuildRequest, except the record is positioned by the given index instead of by
    ''' criteria, and messages carry the index rather than the criteria.
    ''' </summary>
    Friend Function BuildIndexedRequest(ByVal objectName As String, index As Integer, mode As SearchMode) As LookupResult
        Dim result As New LookupResult
        result.SetName(objectName)

        Dim record As Object = Nothing
        Try
            ' The session object is fetched through a different member than in BuildRequest, with
            ' objectName as its argument.
            record = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54058341), CallType.Get, objectName)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, ex.Message, 0, 0, 0)
            Throw New ReportDataException(StringTable.GetString(-54058017) & objectName & StringTable.GetString(-54301379))
        End Try

        Dim found As Boolean = False
        ' The Boolean returned when positioning at the given index decides whether a record was
        ' found.
        If CBool(CallByName(record, StringTable.GetString(-54058348), CallType.Get, index)) Then
            found = True
        End If

        If found Then
            result.SetConstant(ResolveConstant(objectName, record))
            result.SetSucceeded(False)
            Select Case mode
                Case SearchMode.Strict
                    Select Case result.GetConstant().GetNumeric()
                        Case NumericConstants.Record, NumericConstants.Transaction, NumericConstants.Header, NumericConstants.Lookup
                            result.SetSucceeded(CBool(CallByName(record, StringTable.GetString(-54418699), CallType.Get, CInt(CallByName(record, StringTable.GetString(-54326900), CallType.Get)))))
                            result.SetStepKind(StepKind.Indexed)

                        Case NumericConstants.Posting, NumericConstants.Update
                            result.SetSucceeded(True)
                            result.SetStepKind(StepKind.Direct)

                        Case NumericConstants.Setup, NumericConstants.Other
                            result.SetSucceeded(CBool(CallByName(record, StringTable.GetString(-54413264), CallType.Get)))
                            result.SetStepKind(StepKind.Direct)
                    End Select

                Case SearchMode.Lenient
            End Select

            If result.GetSucceeded() Or mode = SearchMode.Lenient Then
                result.SetRecord(record)
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54058371) & objectName & StringTable.GetString(-54058367) & CStr(index) & StringTable.GetString(-54058262), 0, 0, 0)
                Throw New ReportDataException(StringTable.GetString(-54058371) & objectName & StringTable.GetString(-54058367) & CStr(index) & StringTable.GetString(-54058262))
            End If
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54058418) & objectName & StringTable.GetString(-54058367) & CStr(index) & StringTable.GetString(-54058262), 0, 0, 0)
            Throw New ReportDataException(StringTable.GetString(-54058316) & objectName & StringTable.GetString(-54058367) & CStr(index) & StringTable.GetString(-54058262))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Checks the record held by a request according to its step kind and logs an error when the
    ''' check fails; the request is not changed and nothing is thrown.
    ''' </summary>
    Friend Sub ValidateRequest(ByRef request As LookupResult)
        Dim isValid As Boolean = False


        ' Direct requests use a property with no argument; Indexed ones pass an integer read from
        ' another property of the record.
        If request.GetStepKind() = StepKind.Direct Then
            isValid = CBool(CallByName(request.GetRecord(), StringTable.GetString(-54058278), CallType.Get))
        Else
            isValid = CBool(CallByName(request.GetRecord(), StringTable.GetString(-54058281), CallType.Get, CInt(CallByName(request.GetRecord(), StringTable.GetString(-54058304), CallType.Get))))
        End If

        If Not isValid Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54058691) & request.GetName() & StringTable.GetString(-54058715), 0, 0, 0)
        End If

        Select Case request.GetConstant().GetNumeric()
            Case NumericConstants.Record, NumericConstants.Transaction, NumericConstants.Header, NumericConstants.Lookup
                Dim tmp As Boolean = Not CallByName(request.GetRecord(), StringTable.GetString(-54058734), CallType.Get, CInt(CallByName(request.GetRecord(), StringTable.GetString(-54058737), CallType.Get)))
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Invokes a method on the record only for the Record, Transaction, Header and Lookup
    ''' categories; requests in any other category are left untouched. It expects a request built by
    ''' BuildRequest or BuildIndexedRequest, which set both the constant and the record.
    ''' </summary>
    Friend Sub ExecuteRequest(ByRef request As LookupResult)
        Select Case request.GetConstant().GetNumeric()
            Case NumericConstants.Record, NumericConstants.Transaction, NumericConstants.Header, NumericConstants.Lookup
                CallByName(request.GetRecord(), StringTable.GetString(-54058632), CallType.Method)
        End Select

    End Sub

    ''' <summary>
    ''' Joins a file name to the current company's configured folder, falling back to the site
    ''' folder setting.
    ''' </summary>
    Friend Function GetDataPath(ByVal fileName As String) As String
        Dim folder As String = Nothing

        Try
            ' The key is a fixed prefix plus a suffix built from the current company id.
            folder = Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Catch ex As FatalException
            ' Only FatalException triggers the fallback; other exceptions propagate to the caller.
            folder = Settings.getValue(StringTable.GetString(-54327060))
        End Try

        ' The separator is appended only when missing, so folder X gives X, then the separator,
        ' then fileName, while a folder already ending in it is not doubled.
        If Right(folder, 1) <> StringTable.GetString(-54300513) _
        Then
            folder &= StringTable.GetString(-54300513)
        End If
        Return folder & fileName
    End Function

    ''' <summary>
    ''' Result of a lookup, filled by the request builders and read by ValidateRequest and
    ''' ExecuteRequest.
    ''' </summary>
    Friend NotInheritable Class LookupResult
        ''' <summary>
        ''' Object name used in log messages.
        ''' </summary>
        Private name As String
        ''' <summary>
        ''' Late-bound record, stored only after a successful Strict check or in Lenient mode.
        ''' </summary>
        Private record As Object
        ''' <summary>
        ''' Outcome of the Strict check; it stays False in Lenient mode.
        ''' </summary>
        Private succeeded As Boolean
        ''' <summary>
        ''' Category from ResolveConstant, which selects the checks and actions applied to the
        ''' record.
        ''' </summary>
        Private constant As ConstantHolder
        ''' <summary>
        ''' Direct or Indexed, which chooses how ValidateRequest checks the record.
        ''' </summary>
        Private stepKind As StepKind
    End Class

End Module
