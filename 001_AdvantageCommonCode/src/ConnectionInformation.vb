' Holds the result of one connection attempt: whether it connected and the company number the
' server reported in the handshake.
Partial Public Module ServerCommunication
    Public Class ConnectionInformation
        Public Sub New()
            _connected = False
            _serverCompanyNumber = 0
        End Sub
        Friend _connected As Boolean
        Friend _serverCompanyNumber As Integer

        Public Function getServerCompanyNumber() As Integer
            Return _serverCompanyNumber
        End Function
    End Class
End Module
