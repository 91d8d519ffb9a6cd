''' <summary>
''' Holds one employee's pension scheme membership as plain properties, filled either by the caller
''' after the empty constructor or by the Friend constructor from an external object. The Friend
''' constructor copies ten values through late-bound property reads, one statement per property, and
''' takes the employee reference from its own argument.
''' </summary>
<Serializable>
 <System.Reflection.Obfuscation(ApplyToMembers := True, Exclude := True, Feature := "renaming", StripAfterObfuscation := False)> _
Public Class EmployeePension
    Public Property count As Integer
    Public Property employeeSchemeRef As String
    Public Property employeeReference As Integer
    ''' <summary>
    ''' Date is a value type, so an unset date holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property joinedScheme As Date
    Public Property index As Integer
    Public Property leftScheme As Date
    Public Property localPension As Integer

    Public Property pensionReference As String
    Public Property primaryScheme As Integer
    Public Property providerNotifiedJoined As Integer
    Public Property providerNotifiedLeft As Integer

    ''' <summary>
    ''' Leaves every property at its default: zero, Nothing, or Date.MinValue.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Each value is read by member name at run time. A missing member, or a value that cannot be
    ''' converted to the field's type, throws here.
    ''' </summary>
    Friend Sub New(ByVal sdoEmployeePension As Object, employeeReference As Integer)
        ' Taken from the caller, not from the external object.
        Me.employeeReference = employeeReference
        ' Reads run in statement order; if one throws, the constructor fails and no instance
        ' reaches the caller.
        count = CallByName(sdoEmployeePension, StringTable.GetString(-54282416), CallType.Get)
        employeeSchemeRef = CallByName(sdoEmployeePension, StringTable.GetString(-54403804), CallType.Get)
        joinedScheme = CallByName(sdoEmployeePension, StringTable.GetString(-54403828), CallType.Get)
        index = CallByName(sdoEmployeePension, StringTable.GetString(-54282306), CallType.Get)
        leftScheme = CallByName(sdoEmployeePension, StringTable.GetString(-54403727), CallType.Get)
        localPension = CallByName(sdoEmployeePension, StringTable.GetString(-54403744), CallType.Get)
        ' A Nothing value from the external object is stored as Nothing.
        pensionReference = CallByName(sdoEmployeePension, StringTable.GetString(-54403755), CallType.Get)
        primaryScheme = CallByName(sdoEmployeePension, StringTable.GetString(-54403654), CallType.Get)
        providerNotifiedJoined = CallByName(sdoEmployeePension, StringTable.GetString(-54403666), CallType.Get)
        providerNotifiedLeft = CallByName(sdoEmployeePension, StringTable.GetString(-54403699), CallType.Get)
    End Sub

End Class
