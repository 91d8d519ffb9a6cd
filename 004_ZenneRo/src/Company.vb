''' <summary>
''' Keeps a company's id, TCP port, name and three data paths in private fields, read and written
''' only through Get/Set method pairs, and the Serializable attribute lets .NET serializers persist
''' all six fields.
''' </summary>
<System.Serializable()>
Friend NotInheritable Class Company
    Private _id As Integer
    Private _tcpPort As Integer

    Private _name As String
    Private _dataPath As String
    Private _dataPathPayroll As String
    Private _dataPathAct As String

    Public Sub New()
        ' An id or port of -1 means no value has been assigned yet. The name and paths start as
        ' Nothing.
        SetId(-1)
        SetTcpPort(-1)
    End Sub

    Friend Function GetId() As Integer
        Return _id
    End Function

    ''' <summary>
    ''' Stores any value unchecked, so -1 can be assigned again later to mark the id as unset.
    ''' </summary>
    Friend Sub SetId(ByVal value As Integer)
        _id = value
    End Sub

    Friend Function GetTcpPort() As Integer
        Return _tcpPort
    End Function

    ''' <summary>
    ''' No range check is made: a value outside 0 to 65535 is kept as given, so callers must check
    ''' it before using it as a port.
    ''' </summary>
    Friend Sub SetTcpPort(ByVal value As Integer)
        _tcpPort = value
    End Sub

    Friend Function GetName() As String
        Return _name
    End Function

    Friend Sub SetName(ByVal value As String)
        _name = value
    End Sub

    Friend Function GetDataPath() As String
        Return _dataPath
    End Function

    Friend Sub SetDataPath(ByVal value As String)
        _dataPath = value
    End Sub

    Friend Function GetDataPathPayroll() As String
        Return _dataPathPayroll
    End Function

    Friend Sub SetDataPathPayroll(ByVal value As String)
        _dataPathPayroll = value
    End Sub

    Friend Function GetDataPathAct() As String
        Return _dataPathAct
    End Function

    Friend Sub SetDataPathAct(ByVal value As String)
        _dataPathAct = value
    End Sub

End Class
