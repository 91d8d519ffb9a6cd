' Serializable record of one support contract, with dates kept as strings, a cancelled flag and
' payg minute counts bought and remaining.
Imports System.Text

<Serializable()> _
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
Public Class SupportContractTO
    Property software As String
    Property supportType As String
    Property startDate As String
    Property endDate As String
    Property cancelled As Boolean
    Property paygMinutesBought As Integer
    Property paygMinutesRemaining As Integer
    ''' <summary>
    ''' Joins software, supportType and endDate with two separator strings from StringTable;
    ''' startDate, cancelled and the minute counts never appear.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.software + StringTable.GetString(-54265421) + Me.supportType + StringTable.GetString(-54032490) + Me.endDate
    End Function
End Class
