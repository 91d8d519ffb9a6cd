' Writes batches of cached records to a per-company table through GenericCrud, where each record
' is a JSON document with a hash and optional extra columns. Each public method turns its
' dictionary into column-name lists and value rows whose positions must line up. It then opens a
' GenericCrud on "library" for the company and returns the CommandResult lists that calls produce.
' Inserts and updates reset both sync columns to 0 and pass a mutex name formatted from the
' company id. Input with no entries returns an empty list and opens nothing.
Imports System.Runtime.CompilerServices

Public Module DataCacheCrud


        ''' <summary>
        ''' The folder is kept on StorageLocation rather than in this module; the methods below
        ''' build their GenericCrud from the library name and company id alone.
        ''' </summary>
        Public Sub setup(theHubDatabaseFolder As String)
            StorageLocation.SetPath(theHubDatabaseFolder)
        End Sub

        
        ''' <summary>
        ''' Only the keys are carried over; each gets the default UInt32 value 0, and the other
        ''' overload reads keys only.
        ''' </summary>
        Public Function deleteRecordsInDataCache(companyId As Integer,
                                                 table As String,
                                                 recordsToDelete As Dictionary(Of String, String)) As List(Of CommandResult)

            Dim keysToDelete = recordsToDelete.Keys.ToList().ToDictionary(Function(x) x, Function(x) CType(Nothing, UInt32))
            Return deleteRecordsInDataCache(companyId, table, keysToDelete)
        End Function


        ''' <summary>
        ''' Works in two steps over the same keys. First it deletes rows whose id and hash are (key,
        ''' 0). Then it runs an update whose set list is id = 1, for rows whose id and hash are
        ''' (key, 1). Example: keys "A" and "B" give delete rows {"A",0} and {"B",0} and update
        ''' match rows {"A",1} and {"B",1}. The returned list holds the delete results followed by
        ''' the update results.
        ''' </summary>
        Public Function deleteRecordsInDataCache(companyId As Integer,
                                                 table As String,
                                                 keysToDelete As Dictionary(Of String, UInt32)) As List(Of CommandResult)

            Dim output As New List(Of CommandResult)

            If keysToDelete.Count > 0 Then
                ' Match columns for the update, with "new"-prefixed parameters; each row built in
                ' the loop must list the key first, then the hash.
                Dim updateCompoundedPrimaryKeyFieldNames As List(Of String) = {"id", "hash"}.ToList()
                ' Set columns go in the same positions and take the "set" prefix, as in
                ' updateRecordsInDataCache, so the update call below writes id and matches on id
                ' and hash.
                Dim updateRecordUniqueComparisonFieldNames = {"id"}.ToList()
                Dim updateRecordUniqueComparisonParams = QueryBuilder.CreateNamedParameters(updateRecordUniqueComparisonFieldNames, "set")
                Dim updatedCompoundedPrimaryKeyParams = QueryBuilder.CreateNamedParameters(updateCompoundedPrimaryKeyFieldNames, "new")
                Dim updateRecordsCompoundedPrimaryKeyValues As New List(Of List(Of Object))
                Dim updateRecordsUniqueComparisonFieldValues As New List(Of List(Of Object))

                Dim updateFieldNames As New List(Of String) From {"id", "hash"}
                Dim updateRecordsFieldsvalues As New List(Of List(Of Object))

                For Each keyToDelete In keysToDelete.Keys

                    Dim updatePrimaryKeys As New List(Of Object) From {keyToDelete, 1}
                    updateRecordsCompoundedPrimaryKeyValues.Add(updatePrimaryKeys)

                    ' One value per set column; the set list holds id alone.
                    Dim valuesAsList As New List(Of Object) From {1}
                    updateRecordsUniqueComparisonFieldValues.Add(valuesAsList)

                    ' Delete row: the key and hash 0, aligned with updateFieldNames.
                    Dim updateFields As New List(Of Object) From {keyToDelete, 0}
                    updateRecordsFieldsvalues.Add(updateFields)
                Next

                Dim graphCrud As New GenericCrud("library", companyId)

                ' No mutex name is given here, unlike the update that follows, which gets the
                ' company-formatted name.
                Dim deleteResult = graphCrud.deleteRecords(table, updateFieldNames, updateRecordsFieldsvalues, Nothing)

                Dim resultGraph = graphCrud.updateRecords(table,
                                                          updateRecordUniqueComparisonFieldNames,
                                                          updateRecordUniqueComparisonParams,
                                                          updateRecordsUniqueComparisonFieldValues,
                                                          updateCompoundedPrimaryKeyFieldNames,
                                                          updatedCompoundedPrimaryKeyParams,
                                                          updateRecordsCompoundedPrimaryKeyValues,
                                                          LighterSettings.FormatTwoDigitCode(companyId))


                ' Delete results come first, so callers reading by position see them before the
                ' update results.
                output = deleteResult.Concat(resultGraph).ToList()
            End If

            Return output
        End Function

        ''' <summary>
        ''' inserts more than one object of the same type
        ''' </summary>
        ''' <param name="table">like the table for sage attribute was registered, special inserts are the postings and transactions</param>
        ''' <param name="recordsToInsert">the actual objects in dynamic or strings</param>
        ''' <param name="companyId">dynamic or to delete object id</param>
        ''' <returns></returns>
        Public Function insertRecordsToDataCache(companyId As Integer,
                                                         table As String,
                                                 recordsToInsert As Dictionary(Of String, SageDataObjectJsonStringWithHash)) As List(Of CommandResult)

            Dim output As New List(Of CommandResult)

            If CollectionHelpers.HasEntries(recordsToInsert) Then
                ' Fixed columns; every row built at the loop below must give values in this order
                ' before any extra columns.
                Dim fieldNames As List(Of String) = {"id", "document", "hash", "synced", "date_synced"}.ToList()

                ' Extra column names come from the first record only. Every record must carry the
                ' same keys in the same enumeration order, or values land under the wrong column
                ' names.
                If recordsToInsert.Values.First.GetExtraColumns() IsNot Nothing Then
                    For Each extraField In recordsToInsert.Values.First.GetExtraColumns()
                        fieldNames.Add(extraField.Key)
                    Next
                End If


                Dim allFieldsValues As New List(Of List(Of Object))
                For Each rec In recordsToInsert
                    ' Example: key "X" with hash 305 gives {"X", json, 0, 0, "305"}; synced and
                    ' date_synced both start at 0, and the hash goes in as text. With extra
                    ' columns {"branch": 2} the header grows to six names and this row ends with
                    ' 2.
                    Dim fieldValuesList = New List(Of Object) From {rec.Key, rec.Value.GetJson(), 0, 0, CStr(rec.Value.GetHash())}

                    ' The test looks at the first record, but the values appended come from the
                    ' current record.
                    If recordsToInsert.Values.First.GetExtraColumns() IsNot Nothing Then
                        For Each extraField In rec.Value.GetExtraColumns()
                            fieldValuesList.Add(extraField.Value)
                        Next
                    End If

                    allFieldsValues.Add(fieldValuesList)
                Next

                Dim cacheCrud As New GenericCrud("library", companyId)
                ' The same company-formatted name is passed as the mutex name for the whole batch.
                output = cacheCrud.insertRecords(table, fieldNames, allFieldsValues, LighterSettings.FormatTwoDigitCode(companyId))

            End If

            Return output
        End Function

        ''' <summary>
        ''' Matches each row on id alone and rewrites its document and hash. Both sync columns go
        ''' back to 0, so an updated record reads as unsynced, just as a new one does.
        ''' </summary>
        Public Function updateRecordsInDataCache(companyId As Integer, table As String, recordsToUpdate As Dictionary(Of String, SageDataObjectJsonStringWithHash)) As List(Of CommandResult)

            Dim output As New List(Of CommandResult)

            If CollectionHelpers.HasEntries(recordsToUpdate) Then

                Dim updateRecordUniqueComparisonFieldNames = {"id"}.ToList()
                ' Columns written, in the order each value row must follow; extra columns are
                ' appended from the first record, with the same precondition as in the insert.
                Dim updateFieldNames As List(Of String) = {"document", "hash", "synced", "date_synced"}.ToList()

                If recordsToUpdate.Values.First.GetExtraColumns() IsNot Nothing Then
                    For Each extraField In recordsToUpdate.Values.First.GetExtraColumns()
                        updateFieldNames.Add(extraField.Key)
                    Next
                End If

                ' Written columns take "set"-prefixed parameters and the id match takes
                ' "new"-prefixed ones, so the two lists give distinct parameter names.
                Dim updateFieldParams = QueryBuilder.CreateNamedParameters(updateFieldNames, "set")
                Dim updateRecordUniqueComparisonParams = QueryBuilder.CreateNamedParameters(updateRecordUniqueComparisonFieldNames, "new")

                Dim updateRecordsUniqueComparisonFieldValues As New List(Of List(Of Object))
                Dim updateRecordsFieldsValues As New List(Of List(Of Object))

                For Each rec In recordsToUpdate
                    Dim updatePrimaryKeyValues = New List(Of Object) From {rec.Key}
                    updateRecordsUniqueComparisonFieldValues.Add(updatePrimaryKeyValues)

                    Dim recordFieldValuesList = New List(Of Object) From {rec.Value.GetJson(), 0, 0, CStr(rec.Value.GetHash())}

                    If recordsToUpdate.Values.First.GetExtraColumns() IsNot Nothing Then
                        For Each extraField In rec.Value.GetExtraColumns()
                            recordFieldValuesList.Add(extraField.Value)
                        Next
                    End If

                    updateRecordsFieldsValues.Add(recordFieldValuesList)
                Next

                Dim cacheCrud As New GenericCrud("library", companyId)
                ' Arguments go by position: names, parameters and rows of the columns to write,
                ' then names, parameters and rows of the match columns, then the mutex name.
                output = cacheCrud.updateRecords(table,
                                updateFieldNames,
                                updateFieldParams,
                                updateRecordsFieldsValues,
                                updateRecordUniqueComparisonFieldNames,
                                updateRecordUniqueComparisonParams,
                                updateRecordsUniqueComparisonFieldValues,
                                LighterSettings.FormatTwoDigitCode(companyId))
            End If

            Return output
        End Function

        ''' <summary>
        ''' Holds one cache record's JSON text, its UInt32 hash and an optional extra-column
        ''' dictionary. When the first record of a batch has Nothing there, the builders above add
        ''' no extra columns.
        ''' </summary>
        Public Class SageDataObjectJsonStringWithHash

            Private _json As String
            Private _hash As UInt32
            Private _extraColumns As Dictionary(Of String, Object)

            ''' <summary>
            ''' Stores through the setters; the dictionary is kept by reference, so caller changes
            ''' made before an insert or update are what get written.
            ''' </summary>
            Sub New(obj As String, hash As UInt32, extraColumns As Dictionary(Of String, Object))
                SetJson(obj)
                SetHash(hash)
                SetExtraColumns(extraColumns)
            End Sub

            Friend Function GetJson() As String
                Return _json
            End Function

            Friend Sub SetJson(value As String)
                _json = value
            End Sub

            Friend Function GetHash() As UInt32
                Return _hash
            End Function

            Friend Sub SetHash(value As UInt32)
                _hash = value
            End Sub

            Friend Function GetExtraColumns() As Dictionary(Of String, Object)
                Return _extraColumns
            End Function

            Friend Sub SetExtraColumns(value As Dictionary(Of String, Object))
                _extraColumns = value
            End Sub
        End Class


End Module
