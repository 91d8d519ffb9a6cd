''' <summary>
''' Holds one deduction's settings as a serializable set of typed properties. An instance is built
''' either through the empty public constructor, with the caller assigning properties, or through
''' the Friend constructor, which copies each value by name from a late-bound source object.
''' </summary>
<Serializable>
<Reflection.Obfuscation(ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False, Exclude:=True)>
Public Class Deduction

    ''' <summary>
    ''' Sets nothing, so every property keeps its type default (0, or Nothing for the strings) until
    ''' assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' With no declared type, sdoCompany is an Object, and each CallByName is a late-bound property
    ''' get whose member name comes from StringResolver.GetString. A missing member or an
    ''' unconvertible value throws, so the caller never gets a partly filled instance.
    ''' </summary>
    Friend Sub New(ByVal sdoCompany)

        ' Each returned Object is converted implicitly to its property's declared type, such as
        ' Short for the include and subjectTo flags and Decimal for hours and rate.
        clearTDAtYearEnd = CallByName(sdoCompany, StringResolver.GetString(-54440406), CallType.Get)
        count = CallByName(sdoCompany, StringResolver.GetString(-54282416), CallType.Get)
        defaultHours = CallByName(sdoCompany, StringResolver.GetString(-54440429), CallType.Get)
        defaultRate = CallByName(sdoCompany, StringResolver.GetString(-54440444), CallType.Get)
        description = CallByName(sdoCompany, StringResolver.GetString(-54282420), CallType.Get)
        includeIn12WeekAverage = CallByName(sdoCompany, StringResolver.GetString(-54440330), CallType.Get)
        includeInAutoAdvance = CallByName(sdoCompany, StringResolver.GetString(-54440363), CallType.Get)
        includeInHolidayFundAccrual = CallByName(sdoCompany, StringResolver.GetString(-54440258), CallType.Get)
        index = CallByName(sdoCompany, StringResolver.GetString(-54282306), CallType.Get)
        reference = CallByName(sdoCompany, StringResolver.GetString(-54282350), CallType.Get)
        status = CallByName(sdoCompany, StringResolver.GetString(-54264569), CallType.Get)
        subjectToAVC = CallByName(sdoCompany, StringResolver.GetString(-54440304), CallType.Get)
        subjectToCCAEO = CallByName(sdoCompany, StringResolver.GetString(-54440315), CallType.Get)
        subjectToCTAEO = CallByName(sdoCompany, StringResolver.GetString(-54440216), CallType.Get)
        subjectToNI = CallByName(sdoCompany, StringResolver.GetString(-54440225), CallType.Get)
        subjectToOtherAttachments = CallByName(sdoCompany, StringResolver.GetString(-54440255), CallType.Get)
        subjectToPension = CallByName(sdoCompany, StringResolver.GetString(-54440671), CallType.Get)
        subjectToTAX = CallByName(sdoCompany, StringResolver.GetString(-54440682), CallType.Get)

    End Sub

    Public Property clearTDAtYearEnd As Integer
    Public Property count As Integer
    Public Property defaultHours As Decimal
    Public Property defaultRate As Decimal
    Public Property description As String
    ''' <summary>
    ''' The Friend constructor does not read this, so it stays 0 unless assigned afterwards.
    ''' </summary>
    Public Property employerPays As Integer
    Public Property includeIn12WeekAverage As Short
    Public Property includeInAutoAdvance As Short
    Public Property includeInHolidayFundAccrual As Short
    Public Property index As Integer
    Public Property reference As Long
    Public Property status As String
    Public Property subjectToAVC As Short
    Public Property subjectToCCAEO As Short
    Public Property subjectToCTAEO As Short
    Public Property subjectToNI As Short
    Public Property subjectToOtherAttachments As Short
    Public Property subjectToPension As Short
    Public Property subjectToTAX As Short

End Class
