' Minimal copies of types owned by 001 and by areas A, B and C of 004, so that the area-D files
' compile in this branch. Dropped at merge in favour of the owners' classes; names and signatures
' follow the owners' files where those are visible.

Partial Module JsonSettings
    Friend programDataPath As String = String.Empty
    Friend programDataAltPath As String = String.Empty
End Module


Friend Module ContextCleanup
    Friend Sub CloseConnection()
    End Sub
End Module


Partial Class ScheduledTask
    Friend Shared Dispatched As New List(Of String)
    Private code As String
    Private data As String
End Class

Partial Friend Class DatabaseBase
    Friend Function FetchByField(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
    Friend Function getObjectById(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
End Class

Partial Class ItemState(Of T)
    Friend Function ToItemList() As List(Of T)
        Return New List(Of T)
    End Function
    Friend Function ToRecordList() As List(Of T)
        Return New List(Of T)
    End Function
End Class

Partial Module WebappMessageProcessing
    Friend Sub ProcessOperationMessages(operationId As AdvantageCommonCode.Licencing.OperationId)
    End Sub
    Friend Sub PostDataToWebapp(websiteKey As String, base64Contents As String, objectType As String)
    End Sub
    Friend Sub SendWebTableUpdate(details As WebTableUpdateJobDetails, base64txt As String)
    End Sub
    Friend Function CompressGzip(bytes As Byte()) As Byte()
        Using mem As New IO.MemoryStream()
            Using gzip As New IO.Compression.GZipStream(mem, IO.Compression.CompressionMode.Compress, True)
                gzip.Write(bytes, 0, bytes.Length)
            End Using
            Return mem.ToArray()
        End Using
    End Function
    Public Class CreateContactMessage
        Public Property licenceId As Integer
        Public Property actCompanyName As String
        Public Property userId As Integer
        Public Property firstName As String
        Public Property surname As String
        Public Property emailAddress As String
    End Class
    Public Class WebTableUpdateJobDetails
        Public Property tableName As String
        Public Property updateType As String
        Public Property userEmailAddress As String
    End Class
End Module

Friend NotInheritable Class TransferRecord
    Inherits TransferObject
    Private m_RecordId As Guid
    Private m_CreatedAt As DateTime
    Private m_StatusCode As Short
    Public Function RecordId() As Guid
        Return m_RecordId
    End Function
    Public Sub RecordId(ByVal value As Guid)
        m_RecordId = value
    End Sub
    Public Function CreatedAt() As DateTime
        Return m_CreatedAt
    End Function
    Public Sub CreatedAt(ByVal value As DateTime)
        m_CreatedAt = value
    End Sub
    Public Function StatusCode() As Short
        Return m_StatusCode
    End Function
    Public Sub StatusCode(ByVal value As Short)
        m_StatusCode = value
    End Sub
End Class


Partial Class HeaderData
    Friend Sub New()
    End Sub
    Friend Sub New(type As Integer, ref As String)
        Me.type = type
    End Sub
    Friend Sub createJournalInSage()
        Throw New NotSupportedException()
    End Sub
End Class

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Friend Enum PurchaseOrderStatuses
            AwaitingAuthorisation
        End Enum
    End Class

End Module

Friend Module LicenceLookup
    Friend Function IsModuleLicensed(ByVal c As AdvantageCommonCode.Licencing.Operation) As Boolean
        Dim licence = AdvantageCommonCode.Licencing.Licence.getLicence()
        Return licence IsNot Nothing AndAlso licence.isOperationLicensed(c)
    End Function
End Module

Friend Module DatabaseHelpers
    Friend Function GetRecordValue(ByRef dbCommand As SqlClient.SqlDataReader, ByVal dataReader As IDataRecord, ByVal value As String, ByVal dataType As Type) As Object
        Dim i As Integer = dataReader.GetOrdinal(value)
        Return If(dataReader.IsDBNull(i), Nothing, dataReader.GetValue(i))
    End Function
    Friend Sub ReplaceNullParameters(ByRef cmd As SqlClient.SqlCommand)
        For Each param As SqlClient.SqlParameter In cmd.Parameters
            If param.Value Is Nothing Then param.Value = DBNull.Value
        Next
    End Sub
End Module

Partial Module HttpRequester
    Friend Function SendJson(json As String) As String
        Return String.Empty
    End Function
End Module

