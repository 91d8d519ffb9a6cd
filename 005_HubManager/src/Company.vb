''' <summary>
''' Holds one company's settings: an id, the TCP port of the multi-user database service, a name,
''' and three data paths (general, payroll and Act). Each value is a plain get/set pair with no
''' validation. The class is marked Serializable, so its private fields are what an attribute-based
''' serializer stores.
''' </summary>
<Serializable()>
Friend Class Company
    Private _id As Integer
    'tcp port for the full db service, i.e. multi user mode
    Private _tcpPort As Integer
    Private _name As String

    Private _dataPath As String
    Private _dataPathPayroll As String
    Private _dataPathAct As String

    Public Sub New()
        ' Id and port start at -1 rather than 0. Callers can only tell an unset value from a real
        ' one by testing for -1. The name and paths start as Nothing.
        SetCompanyId(-1)
        SetTcpPort(-1)
    End Sub

    Friend Function GetCompanyId() As Integer
        Return _id
    End Function

    Friend Sub SetCompanyId(value As Integer)
        _id = value
    End Sub

    Friend Function GetTcpPort() As Integer
        Return _tcpPort
    End Function

    Friend Sub SetTcpPort(value As Integer)
        _tcpPort = value
    End Sub

    Friend Function GetName() As String
        Return _name
    End Function

    Friend Sub SetName(value As String)
        _name = value
    End Sub

    Friend Function GetDataPath() As String
        Return _dataPath
    End Function

    Friend Sub SetDataPath(value As String)
        _dataPath = value
    End Sub

    Friend Function GetPayrollDataPath() As String
        Return _dataPathPayroll
    End Function

    Friend Sub SetPayrollDataPath(value As String)
        _dataPathPayroll = value
    End Sub

    Friend Function GetActDataPath() As String
        Return _dataPathAct
    End Function

    Friend Sub SetActDataPath(value As String)
        _dataPathAct = value
    End Sub
End Class
