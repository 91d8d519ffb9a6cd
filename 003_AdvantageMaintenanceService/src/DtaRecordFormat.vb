Imports System.Text

''' <summary>
''' Fixed-length records of the accounting package's data files: record sizes by data version, and
''' values written and read at byte offsets, low byte first.
''' </summary>
Friend Module DtaRecordFormat

    Friend Enum Sage50AccountsDtaFile As Integer
        ACCESSDATA
        ASTDATA
        ASTCAT
        HEADER
    End Enum

    ''' <summary>
    ''' The record size of a file at the data version of the current company.
    ''' </summary>
    Friend Function getRecordLength(file As Sage50AccountsDtaFile) As Integer
        Dim version As Integer = CompanyData.getCompanyNumber()
        Select Case file
            Case Sage50AccountsDtaFile.ACCESSDATA
                Select Case version
                    Case 27 : Return 2558
                    Case 28 : Return 2625
                    Case 29 : Return 2810
                    Case 30 : Return 2924
                    Case 31 : Return 3314
                    Case Else : Return 2030
                End Select
            Case Sage50AccountsDtaFile.ASTDATA
                Return If(version >= 30, 425, 403)
            Case Sage50AccountsDtaFile.ASTCAT
                Return If(version >= 30, 116, 94)
            Case Else
                Select Case version
                    Case 22, 23 : Return 784
                    Case 24 : Return 893
                    Case 25 : Return 984
                    Case 26 : Return 986
                    Case 27, 28 : Return 1026
                    Case 29 : Return 1028
                    Case Else : Return 1134
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Writes text into a field of the given length, padded with spaces or cut to fit.
    ''' </summary>
    Friend Sub writeField(ByRef record() As Byte, text As String, offset As Integer, length As Integer)
        Dim bytes() As Byte = Encoding.GetEncoding(1252).GetBytes(Left(text & Space(length), length))
        Array.Copy(bytes, 0, record, offset, length)
    End Sub

    Friend Sub writeField(ByRef record() As Byte, value As UShort, offset As Integer)
        Array.Copy(BitConverter.GetBytes(value), 0, record, offset, 2)
    End Sub

    Friend Sub writeField(ByRef record() As Byte, value As Integer, offset As Integer)
        Array.Copy(BitConverter.GetBytes(value), 0, record, offset, 4)
    End Sub

    Friend Sub writeField(ByRef record() As Byte, value As Double, offset As Integer)
        Array.Copy(BitConverter.GetBytes(value), 0, record, offset, 8)
    End Sub

    Friend Function getString(record() As Byte, offset As Integer, length As Integer) As String
        Return Encoding.GetEncoding(1252).GetString(record, offset, length)
    End Function

    Friend Function getNumeric(record() As Byte, offset As Integer) As Integer
        Return BitConverter.ToInt32(record, offset)
    End Function

    Friend Function getInteger(record() As Byte, offset As Integer) As Short
        Return BitConverter.ToInt16(record, offset)
    End Function

    Friend Function getDouble(record() As Byte, offset As Integer) As Double
        Return BitConverter.ToDouble(record, offset)
    End Function

End Module

''' <summary>
''' Reads a record of the asset data file, in the layout that DtaFileStore.SaveTransactionWithIndex
''' writes.
''' </summary>
Friend Module AssetRecordReader

    Friend Function getAccountFromDtaRecord(record() As Byte) As DtaFileStore.TransactionRecord
        Return New DtaFileStore.TransactionRecord With {
            .Code = DtaRecordFormat.getString(record, 0, 8).Trim,
            .Description = DtaRecordFormat.getString(record, 9, 60).Trim,
            .Location = DtaRecordFormat.getString(record, 70, 60).Trim,
            .Employee = DtaRecordFormat.getString(record, 131, 60).Trim,
            .SerialNumber = DtaRecordFormat.getString(record, 192, 15).Trim,
            .Notes = DtaRecordFormat.getString(record, 208, 60).Trim,
            .SupplierAccount = DtaRecordFormat.getString(record, 269, 8).Trim,
            .BalanceSheetNominal = DtaRecordFormat.getString(record, 278, 8).Trim,
            .ProfitLossNominal = DtaRecordFormat.getString(record, 287, 8).Trim,
            .TypeNumber = DtaRecordFormat.getInteger(record, 296),
            .EntryDateDays = DtaRecordFormat.getInteger(record, 298),
            .CategoryNumber = DtaRecordFormat.getInteger(record, 300),
            .DepartmentNumber = DtaRecordFormat.getInteger(record, 302),
            .StartDateDays = DtaRecordFormat.getInteger(record, 304),
            .DepreciationRate = DtaRecordFormat.getDouble(record, 306),
            .Cost = CDec(DtaRecordFormat.getDouble(record, 314)),
            .DepreciationAmount = DtaRecordFormat.getDouble(record, 322),
            .AccumulatedDepreciation = DtaRecordFormat.getDouble(record, 330),
            .BookValue = CDec(DtaRecordFormat.getDouble(record, 338))}
    End Function

End Module

Friend Module FixedWidthText

    ''' <summary>
    ''' Text padded with spaces or cut to the width of its field.
    ''' </summary>
    Friend Function fixString(text As String, width As Integer) As String
        Return Left(text & Space(width), width)
    End Function

End Module

''' <summary>
''' The common transport header, read from a record of the header data file.
''' </summary>
Friend NotInheritable Class HeaderData
    Inherits AdvantageCommonCode.TransportClasses.HeaderData

    ''' <summary>
    ''' The type is the first byte; the reference, details and deleted flag stand at 19, 50 and 236.
    ''' </summary>
    Friend Shared Function getHeaderDataFromDtaRecord(companyNumber As Integer, record() As Byte, accountRef As String, recordNumber As Integer, withSplits As Boolean) As HeaderData
        Return New HeaderData With {
            .ACCOUNT_REF = accountRef,
            .typeAsSdoInteger = record(0),
            .INV_REF = DtaRecordFormat.getString(record, 19, 30).Trim,
            .DETAILS = DtaRecordFormat.getString(record, 50, 60).Trim,
            .DELETED_FLAG = DtaRecordFormat.getInteger(record, 236)}
    End Function
End Class
