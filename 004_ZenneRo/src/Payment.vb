' Holds one payment definition as a flat, serializable set of properties. An instance is either
' built empty or copied from a late-bound source object. The copying constructor reads each value
' by property name with CallByName and converts it with CInt, CDec or CStr. Each source property
' must therefore exist and convert to its target type, or construction throws.
Imports AdvantageCommonCode.Licencing
Imports System.Reflection

<Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
<Serializable> Public Class Payment

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads all eighteen properties in declaration order, so a failure partway stops construction
    ''' at that property.
    ''' </summary>
    Friend Sub New(sdoPayment As Object)
        Dim source As Object = sdoPayment
        count = CInt(CallByName(source, StringResolver.GetString(-54304348), CallType.Get))
        ' CDec keeps hours and rates as exact decimals; a source value of 7.5 stays exactly 7.5.
        defaultHours = CDec(CallByName(source, StringResolver.GetString(-54411152), CallType.Get))
        defaultRate = CDec(CallByName(source, StringResolver.GetString(-54411163), CallType.Get))
        description = CStr(CallByName(source, StringResolver.GetString(-54303883), CallType.Get))
        ' The flag-like fields stay Integer as read rather than becoming Boolean, so whatever
        ' number the source holds is kept.
        employerPays = CInt(CallByName(source, StringResolver.GetString(-54514292), CallType.Get))
        includeIn12WeekAverage = CInt(CallByName(source, StringResolver.GetString(-54514191), CallType.Get))
        includeInAutoAdvance = CInt(CallByName(source, StringResolver.GetString(-54514212), CallType.Get))
        includeInHolidayFundAccrual = CInt(CallByName(source, StringResolver.GetString(-54514631), CallType.Get))
        index = CInt(CallByName(source, StringResolver.GetString(-54411177), CallType.Get))
        reference = CStr(CallByName(source, StringResolver.GetString(-54303763), CallType.Get))
        status = CStr(CallByName(source, StringResolver.GetString(-54514661), CallType.Get))
        subjectToAVC = CInt(CallByName(source, StringResolver.GetString(-54514666), CallType.Get))
        subjectToCCAEO = CInt(CallByName(source, StringResolver.GetString(-54514565), CallType.Get))
        subjectToCTAEO = CInt(CallByName(source, StringResolver.GetString(-54514578), CallType.Get))
        subjectToNI = CInt(CallByName(source, StringResolver.GetString(-54514603), CallType.Get))
        subjectToOtherAttachments = CInt(CallByName(source, StringResolver.GetString(-54514617), CallType.Get))
        subjectToPension = CInt(CallByName(source, StringResolver.GetString(-54514521), CallType.Get))
        subjectToTAX = CInt(CallByName(source, StringResolver.GetString(-54514548), CallType.Get))
        ' Clears only the local reference; the caller's object is not affected.
        source = Nothing
    End Sub

    Public Property count As Integer
    Public Property defaultHours As Decimal
    Public Property defaultRate As Decimal
    Public Property description As String
    Public Property employerPays As Integer
    Public Property includeIn12WeekAverage As Integer
    Public Property includeInAutoAdvance As Integer
    Public Property includeInHolidayFundAccrual As Integer
    Public Property index As Integer
    Public Property reference As String
    Public Property status As String
    Public Property subjectToAVC As Integer
    Public Property subjectToCCAEO As Integer
    Public Property subjectToCTAEO As Integer
    Public Property subjectToNI As Integer
    Public Property subjectToOtherAttachments As Integer
    Public Property subjectToPension As Integer
    Public Property subjectToTAX As Integer
End Class
