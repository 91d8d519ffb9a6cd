' Members of Sage50FileLayout (Sage50FileLayout.vb) that other areas' files call and its own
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
Imports ZenneRo.Sage50FileLayout

Partial Module Sage50FileLayout
    Friend Enum Sage50BankDataFile
        FIRSTSPLIT
        LASTSPLIT
        NOOFSPLIT
        NOOFTRAN
        FOREIGN_BALANCE
    End Enum
End Module
