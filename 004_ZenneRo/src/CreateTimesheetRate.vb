''' <summary>
''' Describes one rate as serializable properties: a base rate plus optional day and overtime rates,
''' each of which has its own reference and name.
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class CreateTimesheetRate
    Public Property rate As Decimal
    Public Property reference As String
    Public Property name As String
    ''' <summary>
    ''' The class does not enforce the useDayRate flag, so the day-rate values are stored whether or
    ''' not it is set.
    ''' </summary>
    Public Property useDayRate As Boolean
    Public Property dayRateThreshold As Decimal
    Public Property dayRate As Decimal
    Public Property dayRateReference As String
    Public Property dayRateName As String
    Public Property useOvertimeRate As Boolean
    Public Property overtimeRate As Decimal
    Public Property overtimeRateReference As String
    Public Property overtimeRateName As String

End Class
