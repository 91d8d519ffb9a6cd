' Keeps a process-wide cache of cost codes, read either through a late-bound session recordset or
' by parsing raw records from the cost-code data file with a parser chosen by product code. Each
' load path fills a new list and hands it to setCostCodes, which builds an ID dictionary, drops
' any record with ID 0 and marks the cache loaded. The ID and list lookups load on demand, but the
' two text lookups do not, so they need a prior load. A blank dummy code with ID 0 stands for "no
' cost code" in lists and lookups.
Imports AdvantageCommonCode
Imports System.Reflection

Module CostCodeFunctions

    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CostCode
        Inherits SageDataObject

        ''' <summary>
        ''' Only getCostCodes takes this lock, and only while choosing its result; loading and the
        ''' other lookups run outside it.
        ''' </summary>
        Private Shared costCodeLock As New Object
        Private Shared costCodesLoaded As Boolean = False
        Private Shared costCodes As List(Of CostCode) = Nothing
        Private Shared costCodesDictionary As Dictionary(Of Integer, CostCode) = Nothing
        ''' <summary>
        ''' Created on first load and kept across resetList, so it stays the same instance between
        ''' reloads.
        ''' </summary>
        Private Shared dummyCostCode As CostCode = Nothing

        ''' <summary>
        ''' Empty strings rather than Nothing let ToString and the reference comparisons work on the
        ''' dummy, whose ID stays 0.
        ''' </summary>
        Public Sub New()
            Reference = String.Empty
            Description = String.Empty
        End Sub

        Public Property Reference As String

        Public Property Description As String

        Public Property CostCodeID As Integer

        Friend Overrides Function getRecordNumber() As Integer

            ' Always throws; cost codes are looked up by CostCodeID, not by record number.
            Throw New NotImplementedException("Invalid code path attempted")

        End Function

        Friend Shared Function isCostCodeListLoaded() As Boolean

            Return costCodesLoaded

        End Function

        Friend Shared Function getCostCodes(mode As Constants.ConnectionMode, forceReload As Boolean, includeDummyCostCode As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of CostCode)

            ' The load runs before the lock is taken. Restricted results are new lists and the
            ' dummy case builds a new list with the dummy first, but the plain case returns the
            ' cached list itself.
            If forceReload Or (Not costCodesLoaded) Then loadCostCodes(mode)

            SyncLock costCodeLock

                If restrict Then
                    Return restrictByAllowedList(allowedList, includeDummyCostCode)
                ElseIf includeDummyCostCode Then
                    Return (New List(Of CostCode) From {dummyCostCode}).Concat(costCodes).ToList
                Else
                    Return costCodes
                End If

            End SyncLock

        End Function

        ''' <summary>
        ''' Does not load the cache, so it expects a prior load. A blank or whitespace-only
        ''' reference yields the dummy; otherwise the untrimmed value must equal a Reference
        ''' exactly.
        ''' </summary>
        Friend Shared Function getCostCodeFromListByReference(costCodeReferenceToFind As String) As CostCode

            If costCodeReferenceToFind Is Nothing OrElse costCodeReferenceToFind.Trim = String.Empty Then

                Return dummyCostCode

            Else

                For Each code In costCodes
                    If code.Reference = costCodeReferenceToFind Then
                        Return code
                    End If
                Next

                Throw New ReportGenerationException("Cost code " & costCodeReferenceToFind & " not found")

            End If

        End Function

        ''' <summary>
        ''' Matches the ToString form, so with Reference "A1" and Description "Labour" the text to
        ''' pass is "A1 - Labour".
        ''' </summary>
        Friend Shared Function getCostCodeStringFromList(costCodeStringToFind As String) As CostCode

            If costCodeStringToFind Is Nothing OrElse costCodeStringToFind.Trim = String.Empty Then

                Return dummyCostCode

            Else

                For Each code In costCodes
                    If code.ToString = costCodeStringToFind Then
                        Return code
                    End If
                Next

                Throw New ReportGenerationException("Cost code " & costCodeStringToFind & " not found")

            End If

        End Function

        Friend Shared Sub populateColumnList(col As Object)

            ' The dummy comes first and its ToString is empty, so the column's first item is a
            ' blank entry. Items.add is late-bound on whatever control is passed.
            For Each code In getCostCodes(Constants.ConnectionMode.directory, False, True)
                col.Items.add(code.ToString)
            Next

        End Sub

        Private Shared Sub loadCostCodes(mode As Constants.ConnectionMode)

            ' Product codes 21 to 31 read the data file directly unless the useOldCostCodeRead
            ' setting is true; any other code uses the recordset path.
            If Settings.getBooleanValue("useOldCostCodeRead") = False Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadCostCodesByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If

            Dim newCostCodes As New List(Of CostCode)
            Dim code As CostCode
            ' The handle argument is True for every mode except directory.
            Dim costCodesNet As Object = SageAccountsSession.GetHandle(mode <> Constants.ConnectionMode.directory, False).Openrecordset
            Dim currentCostCode As Object = SageAccountsSession.GetHandle(mode <> Constants.ConnectionMode.directory, False).CurrentCostCode

            ' The loop reuses currentCostCode as its iteration variable, so the value fetched just
            ' above is overwritten on the first pass.
            For Each currentCostCode In costCodesNet
                code = New CostCode
                code.Reference = currentCostCode.Reference
                code.Description = currentCostCode.Description
                code.CostCodeID = currentCostCode.CostCodeID
                ' Records with an empty reference are left out of the cache.
                If code.Reference <> String.Empty Then
                    newCostCodes.Add(code)
                End If
            Next

            If dummyCostCode Is Nothing Then dummyCostCode = New CostCode

            setCostCodes(newCostCodes)

        End Sub

        Friend Shared Sub loadCostCodesByDirectFileAccess(sageVersion As Integer)

            Dim newCostCodes As New List(Of CostCode)
            Dim code As CostCode

            ' // connect and open the pcostcds file for read //

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "connecting", 42000, 42, 0)

            Dim costCodeFileLines As List(Of Byte()) = RecordFile.OpenRecords(costCodeFileName, Sage50FileLayout.Sage50AccountsDtaFile.PCCOSTCD, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "received CostCodes file", 42001, 42, 0)

            ' The counter starts at 1, so each record is read at index pccostcdLine - 1.
            For pccostcdLine As Integer = 1 To costCodeFileLines.Count
                Dim currentCostCodesByteString() As Byte = costCodeFileLines(pccostcdLine - 1)
                code = Nothing
                ' Each product code has its own parser. Any code outside 21 to 31 leaves code as
                ' Nothing, and the Reference check below would then fail.
                Select Case sageVersion
                    Case 21
                        code = SageRecordParser3.ParseCostCode(currentCostCodesByteString)
                    Case 22
                        code = RecordParser.ParseCostCode(currentCostCodesByteString)
                    Case 23
                        code = SageRecordParser4.ParseCostCode(currentCostCodesByteString)
                    Case 24
                        code = RecordParsers.ParseCostCode(currentCostCodesByteString)
                    Case 25
                        code = SageRecordParser2.ParseCostCode(currentCostCodesByteString)
                    Case 26
                        code = SageRecordReader.BuildCostCode(currentCostCodesByteString)
                    Case 27
                        code = SageRecordMapper.MapCostCode(currentCostCodesByteString)
                    Case 28
                        code = RecordMapper.ReadCostCode(currentCostCodesByteString)
                    Case 29
                        code = RecordLoader.LoadCostCode(currentCostCodesByteString)
                    Case 30
                        code = SageRecordMapper2.ParseCostCode(currentCostCodesByteString)
                    Case 31
                        code = RecordParser2.ParseCostCode(currentCostCodesByteString)
                End Select
                ' Records with an empty reference, or with Chr(255) anywhere in it, are skipped.
                If code.Reference <> String.Empty And Not code.Reference.Contains(Chr(255)) Then newCostCodes.Add(code)
            Next

            setCostCodes(newCostCodes)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "end", 42002, 42, 0)

        End Sub

        Friend Shared Sub setCostCodes(newCostCodes As List(Of CostCode))

            ' A Nothing list is ignored, leaving the previous cache and loaded flag as they were.
            If newCostCodes Is Nothing Then Exit Sub

            resetList()
            costCodes = newCostCodes

            Try
                ' ToDictionary throws on duplicate CostCodeIDs. The list is still kept, but the
                ' dictionary is left empty, so every ID lookup then reports "not found".
                costCodesDictionary = costCodes.ToDictionary(Function(c) c.CostCodeID)
            Catch ex As Exception
                costCodesDictionary = New Dictionary(Of Integer, CostCode)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "failed to create costCodesDictionary: " & ex.Message, 42003, 0, 0)
            End Try

            If dummyCostCode Is Nothing Then dummyCostCode = New CostCode

            costCodesLoaded = True

            ' ID 0 is kept for the dummy. Any real record with that ID is dropped from both the
            ' list and the dictionary, so lookups of 0 only ever give the dummy.
            If costCodesDictionary.ContainsKey(0) Then
                costCodes.Remove(costCodesDictionary(0))
                costCodesDictionary.Remove(0)
            End If

        End Sub

        ' // update and re-read costCodes //

        Friend Shared Sub updateCostCode(updatedCostCode As CostCode)

            ' Forces a fresh load before the entry is replaced. If the ID is missing, the
            ' exception skips the final reset and the freshly loaded cache remains.
            resetList()
            loadCostCodes(Constants.ConnectionMode.directory)
            If costCodesDictionary.ContainsKey(updatedCostCode.CostCodeID) Then
                costCodesDictionary(updatedCostCode.CostCodeID) = updatedCostCode
            Else
                Throw New ReportGenerationException("CostCode " & CStr(updatedCostCode.CostCodeID) & " not found")
            End If
            ' Clears the cache again, so the replacement above is discarded and the next lookup
            ' reloads from the source.
            resetList()

        End Sub

        ''' <summary>
        ''' Clears the list, dictionary and loaded flag only; dummyCostCode is kept.
        ''' </summary>
        Friend Shared Sub resetList()

            costCodes = Nothing
            costCodesDictionary = Nothing
            costCodesLoaded = False

        End Sub

        Friend Shared Function getCostCodeFromList(costCodeRefToFind As Integer, includeDummyCostCode As Boolean) As CostCode

            If Not costCodesLoaded Then loadCostCodes(Constants.ConnectionMode.directory)

            ' An ID of 0 gives the dummy only when includeDummyCostCode is True. With False, 0 is
            ' never in the dictionary, so it raises "Cost code 0 not found".
            If costCodeRefToFind = 0 And includeDummyCostCode Then
                getCostCodeFromList = dummyCostCode
            Else
                Try
                    getCostCodeFromList = costCodesDictionary(costCodeRefToFind)
                Catch ex As KeyNotFoundException
                    Throw New ReportGenerationException("Cost code " & CStr(costCodeRefToFind) & " not found")
                End Try
            End If

        End Function

        ''' <summary>
        ''' Allowed entries are IDs as strings, so "15" admits the code with CostCodeID 15. A
        ''' Nothing list yields only the dummy, if requested, or an empty list.
        ''' </summary>
        Friend Shared Function restrictByAllowedList(allowedCostCodes As List(Of String), includeDummyCostCode As Boolean) As List(Of CostCode)

            ' Called from getCostCodes while it holds the lock, so a load here runs under that
            ' lock.
            If Not costCodesLoaded Then loadCostCodes(Constants.ConnectionMode.directory)

            Dim selectedCostCodes As New List(Of CostCode)

            If includeDummyCostCode Then selectedCostCodes.Add(dummyCostCode)

            If allowedCostCodes IsNot Nothing Then
                For Each nominal In costCodes
                    If allowedCostCodes.Contains(CStr(nominal.CostCodeID)) Then selectedCostCodes.Add(nominal)
                Next
            End If

            Return selectedCostCodes

        End Function

        Public Overrides Function ToString() As String
            ' The dummy and any code with an empty reference display as an empty string, not " -
            ' ".
            If Reference <> String.Empty Then
                ToString = Reference & " - " & Description
            Else
                ToString = String.Empty
            End If
        End Function

        Public Overrides Function toCode() As String
            ' Gives the ID as text, so the dummy yields "0".
            toCode = CStr(CostCodeID)
        End Function

    End Class

End Module
