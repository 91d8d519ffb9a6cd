' Members of PurchaseOrderFunctions (PurchaseOrderFunctions.6.vb) that other areas' files call and its own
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
Imports ZenneRo.PurchaseOrderFunctions

Partial Module PurchaseOrderFunctions
    Public Class PurchaseOrderEmail
        Public Property po As PurchaseOrder
        Public Property emailType As PurchaseOrderEmailType
    End Class
End Module

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Friend Enum PurchaseOrderStatuses
            AwaitingAuthorisation
        End Enum
    End Class

End Module

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotSupportedException()
        End Function
    End Class
End Module
