''' <summary>
''' Carries one timesheet entry as plain serializable properties, with the rate and resource details
''' held in nested objects; the class has no logic of its own.
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class CreateTimesheetMessage
    Public Property id As Integer
    Public Property rateId As Integer
    Public Property startDate As Date
    ''' <summary>
    ''' These flat rate values repeat fields that also exist on the nested rate object, and nothing
    ''' in this class keeps the two sets in step.
    ''' </summary>
    Public Property hourlyRateUsed As Decimal
    Public Property useDayRate As Boolean
    Public Property dayRateThreshold As Decimal
    Public Property dayRateUsed As Decimal
    Public Property useOvertimeRate As Boolean
    Public Property overtimeRateUsed As Decimal

    ''' <summary>
    ''' The seven unit values are separate numbered properties rather than a collection, so any code
    ''' that uses them must read each one by name.
    ''' </summary>
    Public Property units1 As Decimal
    Public Property units2 As Decimal
    Public Property units3 As Decimal
    Public Property units4 As Decimal
    Public Property units5 As Decimal
    Public Property units6 As Decimal
    Public Property units7 As Decimal

    Public Property processDateSetting As String

    Public Property rate As CreateTimesheetRate
    Public Property resource As CreateTimesheetResource

End Class
