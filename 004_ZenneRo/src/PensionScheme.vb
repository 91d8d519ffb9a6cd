' Carries one pension scheme's settings and provider contact details as plain properties. The
' object constructor copies each value from a late-bound scheme object by a resolved member name.
' The empty constructor leaves strings Nothing and integers zero.
Imports System.Web.SessionState
Imports System.Text
Imports System.Data.Odbc
Imports System.ComponentModel

<Serializable()>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class PensionScheme

#Region "INITIALISER"
	Public Sub New()
	End Sub

	''' <summary>
	''' Reads twenty-one members in a fixed order via CallByName. Each result arrives as Object and
	''' is converted implicitly on assignment, so a value that cannot convert throws at that line
	''' and leaves the object partly filled.
	''' </summary>
	Friend Sub New(ByVal sdoPensionScheme As Object)
		' Count and index are taken as returned; nothing here checks their range or uniqueness.
		Me.count = CallByName(sdoPensionScheme, StringResolver.GetString(-54282416), CallType.Get)
		Me.description = CallByName(sdoPensionScheme, StringResolver.GetString(-54282420), CallType.Get)
		Me.index = CallByName(sdoPensionScheme, StringResolver.GetString(-54282306), CallType.Get)
		Me.pensionType = CallByName(sdoPensionScheme, StringResolver.GetString(-54515113), CallType.Get)
		Me.providerAccNumber = CallByName(sdoPensionScheme, StringResolver.GetString(-54515015), CallType.Get)
		Me.providerAccType = CallByName(sdoPensionScheme, StringResolver.GetString(-54515039), CallType.Get)
		Me.providerAddress1 = CallByName(sdoPensionScheme, StringResolver.GetString(-54515049), CallType.Get)
		Me.providerAddress2 = CallByName(sdoPensionScheme, StringResolver.GetString(-54514948), CallType.Get)
		Me.providerAddress3 = CallByName(sdoPensionScheme, StringResolver.GetString(-54514971), CallType.Get)
		Me.providerAddress4 = CallByName(sdoPensionScheme, StringResolver.GetString(-54514998), CallType.Get)
		Me.providerAddress5 = CallByName(sdoPensionScheme, StringResolver.GetString(-54515405), CallType.Get)
		Me.providerContact = CallByName(sdoPensionScheme, StringResolver.GetString(-54515432), CallType.Get)
		Me.providerEmail = CallByName(sdoPensionScheme, StringResolver.GetString(-54515442), CallType.Get)
		Me.providerFax = CallByName(sdoPensionScheme, StringResolver.GetString(-54515342), CallType.Get)
		Me.providerName = CallByName(sdoPensionScheme, StringResolver.GetString(-54515356), CallType.Get)
		Me.providerPostcode = CallByName(sdoPensionScheme, StringResolver.GetString(-54515383), CallType.Get)
		Me.providerRollNumber = CallByName(sdoPensionScheme, StringResolver.GetString(-54515266), CallType.Get)
		Me.providerSortCode = CallByName(sdoPensionScheme, StringResolver.GetString(-54515303), CallType.Get)
		Me.providerTelephone = CallByName(sdoPensionScheme, StringResolver.GetString(-54515314), CallType.Get)
		Me.qualifyingScheme = CallByName(sdoPensionScheme, StringResolver.GetString(-54515210), CallType.Get)
		Me.salarySacrifice = CallByName(sdoPensionScheme, StringResolver.GetString(-54515233), CallType.Get)
	End Sub
#End Region

#Region "INTERPRETER"
	''' <summary>
	''' All values stay exactly as copied in or set by callers, with no validation, trimming or
	''' defaults beyond the type's own.
	''' </summary>
	Public Property count() As Integer
	Public Property description() As String
	Public Property index() As Integer
	''' <summary>
	''' pensionType, providerAccType, qualifyingScheme and salarySacrifice are Integer codes as
	''' received from the source; no mapping to names or flags happens in this class.
	''' </summary>
	Public Property pensionType() As Integer
	''' <summary>
	''' Bank and provider account details are held as strings, in whatever form the source object
	''' returned.
	''' </summary>
	Public Property providerAccNumber() As String
	Public Property providerAccType() As Integer
	''' <summary>
	''' Five free-form address lines, then postcode, each copied separately with no joining or
	''' formatting.
	''' </summary>
	Public Property providerAddress1() As String
	Public Property providerAddress2() As String
	Public Property providerAddress3() As String
	Public Property providerAddress4() As String
	Public Property providerAddress5() As String
	Public Property providerContact() As String
	Public Property providerEmail() As String
	Public Property providerFax() As String
	Public Property providerName() As String
	Public Property providerPostcode() As String
	Public Property providerRollNumber() As String
	Public Property providerSortCode() As String
	Public Property providerTelephone() As String
	Public Property qualifyingScheme() As Integer
	Public Property salarySacrifice() As Integer
#End Region

End Class
