' The record lookup that RecordExceptions.EmptyPlaceholder names: no file of the first commit holds it.
' Its lookups go through the record lists the service loads; the close is refused as recoverable, as its
' caller expects a failed close to be, since no file names the accounting program to close.

''' <summary>Record lookups by table and key, and the accounting session's close.</summary>
Friend NotInheritable Class RecordLookupCache
    Private ReadOnly found As New Dictionary(Of String, Object)

    ''' <summary>
    ''' The customer, supplier, bank or nominal record for a key, by the table names the import
    ''' passes; a record once found is kept until Reset. Throws when the list holds no such record.
    ''' </summary>
    Friend Function FindRecord(tableName As String, key As String) As Object
        Dim record As Object = Nothing
        If found.TryGetValue(tableName & "|" & key, record) Then Return record
        Select Case tableName
            Case StringTable.GetString(-54300867)
                record = CustomerFunctions.Customer.findByAccountRef(key)
            Case StringTable.GetString(-54300881)
                record = SupplierFunctions.SupplierCode.findByAccountRef(key)
            Case StringTable.GetString(-54300922)
                record = BankFunctions.BankCode.findByAccountRef(key)
            Case StringTable.GetString(-54300910)
                record = NominalFunctions.NominalCode.getNominalAccountInfoFromList(key)
        End Select
        If record Is Nothing Then Throw New Lookups.LookupException("No record was found in " & tableName & " for account " & key & ".")
        found(tableName & "|" & key) = record
        Return record
    End Function
    ''' <summary>Forgets the records found, so the next lookups read the lists again.</summary>
    Friend Sub Reset()
        found.Clear()
    End Sub
    Friend Sub CloseAccountingSoftware()
        Throw New AdvantageCommonCode.RecoverableException("The accounting program to close is not named in this code.")
    End Sub
End Class

Partial Module RecordExceptions
    Friend ReadOnly EmptyPlaceholder As New RecordLookupCache
End Module
