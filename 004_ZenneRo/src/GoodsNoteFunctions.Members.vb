' Members of GoodsNoteFunctions (GoodsNoteFunctions.vb) that other areas' files call and its own
' area has not written yet; bodies that need that area's code throw NotSupportedException.

Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Threading
Imports SQLighter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports AdvantageCommonCode
Imports ZenneRo.GoodsNoteFunctions

Partial Module GoodsNoteFunctions
    Partial Class GoodsReceivedNote
        Friend Shared Sub deleteRecordByRecordNumber(recordNumber As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Module
