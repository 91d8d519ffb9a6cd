' Members of Constants (Constants.vb) that other areas' files call and its own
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

Partial Module Constants
    Friend NotInheritable Class SettingsKeys
        Friend Const disableDirectFileAccess As String = "disableDirectFileAccess"
    End Class
    Friend NotInheritable Class Sage50
        Friend NotInheritable Class SettingsKeys
            Friend Const advDataFolder As String = "advDataFolder"
        End Class
    End Class
    Friend NotInheritable Class sf
        Friend Const DiskDB As String = "DEPARTM"
    End Class
    Friend Const customLineItemStockCode As String = "customLineItemStockCode"
    Friend Const purchaseOrderNotFoundPrefix As String = "purchaseOrderNotFoundPrefix"
    Friend Const notFoundSuffix As String = "notFoundSuffix"
End Module
