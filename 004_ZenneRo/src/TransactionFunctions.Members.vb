' Members of TransactionFunctions (TransactionFunctions.vb) that other areas' files call and its own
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
Imports ZenneRo.TransactionFunctions

Partial Module TransactionFunctions
    Friend NotInheritable Class TransactionTypeHelper
        Friend Shared Function isCreditDocument(t As TransactionTypes) As Boolean
            Throw New NotSupportedException()
        End Function
    End Class
    Friend NotInheritable Class Constants
        Friend Shared docTypesThatDoNotUseVatCodes As New List(Of String)
    End Class
    Friend cashTransactionTypes As New List(Of String)
    Friend duplicateReferenceWarningOptions As New List(Of String)
    Friend Function deq(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function DecodeTaxCode(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function IdentifyWarnings(connectionMode As ZenneRo.Constants.ConnectionMode, headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function ConsolidateHeaders(headers As List(Of HeaderData)) As List(Of HeaderData)
        Throw New NotSupportedException()
    End Function
End Module
