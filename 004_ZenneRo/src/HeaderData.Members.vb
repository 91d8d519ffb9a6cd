' Members of HeaderData (HeaderData.vb) that other areas' files call and its own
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

Partial Class HeaderData
    Public Enum RequiredInformationCheck
        Spreadsheet
    End Enum
    Public Property headerRecordNumber As Integer
    Public Property currencyCode As String
    Public Property currencyId As Integer
    Public Property exchangeRate As Double
    Public Property ref As String
    Public Property BANK_CODE_AS_INTEGER As Integer
    Public Property splits As New List(Of SplitData)
    Friend Property spreadsheetRowNumber As Integer = -1
    Friend Property detailsTruncated As Boolean
    Friend Property extraRefTruncated As Boolean
    Friend Property refTruncated As Boolean
    Friend Property lineErrors As New List(Of String)
    Friend Property allocationRefs As List(Of String)
    Friend Property doReversal As Boolean
    Friend Property reversalDate As Date
    Friend Property linkToPoc As Boolean
    Friend Property savePostingNumbers As Boolean
    Friend Function getNetAmount() As Decimal
        Return NET_AMOUNT
    End Function
    Friend Function getTaxAmount() As Decimal
        Return TAX_AMOUNT
    End Function
    Friend Shared Function getSdoIntegerForTypeString(typeString As String) As Integer
        Throw New NotSupportedException()
    End Function
    Friend Shared Function disallowedTransactionType(typeString As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Friend Shared Function ensureTransactionImportsBalance(headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Shared Function getHeaderDataByRecordNumber(recordNumber As Integer, forceReload As Boolean) As HeaderData
        Throw New NotSupportedException()
    End Function
    Friend Function checkAllRequiredInformationIsPresent(check As RequiredInformationCheck) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function verifyAccountsExist() As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function reverseJournal(refPrefix As String, extraRefPrefix As String) As HeaderData
        Throw New NotSupportedException()
    End Function
    Friend Sub createSingleTransactionPostOnceLoggedOn()
        Throw New NotSupportedException()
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
