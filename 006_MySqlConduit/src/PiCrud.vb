Imports System.Reflection

''' <summary>
''' The GenericCrud that the service mirrors its data cache through. Records held as their base
''' type go to the table of their own class, and each company's writes run under the company's
''' two-digit code as mutex name.
''' </summary>
Public Class PiCrud
    Inherits GenericCrud

    ''' <summary>
    ''' Connects as the library's connection name, with no password.
    ''' </summary>
    Public Sub New(serverAddress As String, portNumber As Integer, databaseName As String)
        MyBase.New(serverAddress, portNumber, String.Empty, databaseName)
    End Sub

    ''' <summary>
    ''' The records are taken as instances of the first record's class.
    ''' </summary>
    Public Sub replaceBaseRecordsInPi(Of T As Class)(records As List(Of T), dbVersion As Integer)
        If records.Count > 0 Then
            callForRecordType(NameOf(replaceRecordsOfType), records(0), records, dbVersion)
        End If
    End Sub

    Public Sub updateBaseRecordsInPi(Of T As Class)(records As List(Of T), dbVersion As Integer)
        If records.Count > 0 Then
            callForRecordType(NameOf(updateRecordsOfType), records(0), records, dbVersion)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the rows of the table of record's class whose primary key is one of the codes, the
    ''' keys of codesToDelete; the hashes are not used.
    ''' </summary>
    Public Sub deleteRecordsFromPIInCacheFormat(record As Object, codesToDelete As Dictionary(Of String, UInt32), dbVersion As Integer)
        callForRecordType(NameOf(deleteCodesOfType), record, codesToDelete.Keys.ToList(), dbVersion)
    End Sub

    Private Sub replaceRecordsOfType(Of R As Class)(records As IEnumerable, dbVersion As Integer)
        replaceGenericRecords(records.Cast(Of R).ToList(), QueryMetadata.FormatTwoDigits(dbVersion))
    End Sub

    Private Sub updateRecordsOfType(Of R As Class)(records As IEnumerable, dbVersion As Integer)
        updateGenericRecords(records.Cast(Of R).ToList(), QueryMetadata.FormatTwoDigits(dbVersion))
    End Sub

    Private Sub deleteCodesOfType(Of R As Class)(codes As List(Of String), dbVersion As Integer)
        Dim blueprint As New TableBlueprint(Of R)
        deleteRecords(blueprint.GetTableName(),
                      blueprint.GetPrimaryKeyNames(),
                      codes.Select(Function(code) New List(Of Object) From {code}).ToList(),
                      QueryMetadata.FormatTwoDigits(dbVersion))
    End Sub

    Private Sub callForRecordType(methodName As String, record As Object, ParamArray arguments() As Object)
        GetType(PiCrud).GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic).MakeGenericMethod(record.GetType()).Invoke(Me, arguments)
    End Sub
End Class
