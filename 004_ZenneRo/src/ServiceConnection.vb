''' <summary>
''' The names the service registers under: the service name that mono-service and the service
''' manager know it by, and the event log it writes to before a company has its own.
''' </summary>
Friend Module ServiceConnection
    Friend Const ServiceName As String = "ZenneRo"
    Friend Const EventLogName As String = "ZenneRo"
End Module
