''' <summary>
''' Keeps one shared session to a late-bound accounting engine object and connects, checks and
''' releases it. ConnectSession is the entry point. It picks a database path, loads the engine
''' through setAccountsDB for the product code read from a one-byte marker file, and applies the
''' product-code allow-list. It then calls InitialiseSession, which registers, fetches a shared or
''' exclusive workspace, opens the database and runs the blocked-mode and share-flag checks; after a
''' stale queue record is cleared it is retried once. Shared fields hold the singleton, the stored
''' key name, and the allow-lists, which the Set methods must configure before connecting. Failures
''' come from the engine's last error via throwLogonError, and ReleaseSession and ResetSession close
''' the workspace and drop the engine references.
''' </summary>
Public NotInheritable Class SageAccountsSession

	Friend Shared SessionTimeout As TimeSpan = New TimeSpan(0, 0, 60)
	''' <summary>
	''' Status codes read from queue records; isLockFileDeleted treats a record whose code is in
	''' this list as blocking the company.
	''' </summary>
	Private Shared advDBSQL As List(Of Short) = New List(Of Short) From {1, 2, 3, 8, 14, 15, 16, 35, 37, 43, 45, 46, 47, 49, 50, 56, 58}
	''' <summary>
	''' Subset of advDBSQL that isLockFileDeleted no longer treats as blocking once the product code
	''' is 26 or higher.
	''' </summary>
	Private Shared advDBBDE As List(Of Short) = New List(Of Short) From {14, 15, 16, 46, 47}
	Friend Shared ShortTimeoutSeconds As Integer = 100
	Friend Shared MediumTimeoutSeconds As Integer = 30
	Friend Shared LongTimeoutSeconds As Integer = 120

	''' <summary>
	''' Backs IsCompanyCheckEnabled; when True, ConnectSession rejects any product code missing from
	''' supportedMultiInstanceYears.
	''' </summary>
	Private Shared usesMultiInstanceSage As Boolean
	''' <summary>
	''' Nothing until SetAllowedCompanyIds runs; ConnectSession calls Contains on it when the
	''' company check is on, so it must be set before enabling that check.
	''' </summary>
	Private Shared supportedMultiInstanceYears As List(Of Integer)

	''' <summary>
	''' Backs IsFlagCheckEnabled; when True, checkShareFlags rejects a database whose share flag is
	''' missing from supportedNonEnterpriseSageProductTypes.
	''' </summary>
	Private Shared requiresNonEnterpriseSage As Boolean
	''' <summary>
	''' Nothing until SetAllowedFlags runs; checkShareFlags reads it whenever the flag check is on.
	''' </summary>
	Private Shared supportedNonEnterpriseSageProductTypes As List(Of Integer)

	'Properties
	Private _accountingSoftware As ZenneRo.Constants.ConnectionMode

	''' <summary>
	''' InitialiseSession stores the login username here via ApplyActiveSettingsKey;
	''' GetSettingsKeyName returns it, and ConnectSession logs it and passes it to throwLogonError.
	''' </summary>
	Private Shared sageExecutable As String

	'Write access to these is private.
	Private Shared _instance As SageAccountsSession	'Singleton access

	'Private Objects
	Private accountingSoftwareInterface As Object			'Sage 50 engine object
	Private workspaces As Object							'Workspace collection of the engine object
	Private connection As Object							'Shared workspace
	Private exclusiveConnection As Object					'Exclusive workspace
	Private sageLockFileExists As Boolean					'True if the shared workspace is connected.
	Private MYOBLockFileExists As Boolean					'True if the exclusive workspace is connected.
	''' <summary>
	''' Set by loadAccountsDB from the marker file; GetProductCode returns it while an instance
	''' exists, so it reads 0 until an engine is loaded.
	''' </summary>
	Private productYear As Integer

	''' <summary>
	''' Runs once before the class is first used. Both checks start disabled, and no instance exists
	''' until ConnectSession or InitialiseSession creates one.
	''' </summary>
	Shared Sub New()
		SetCompanyCheckEnabled(False)
		SetFlagCheckEnabled(False)
		setSageExecutableFilename(Nothing)
		_instance = Nothing
	End Sub

	''' <summary>
	''' Starts in ConnectionMode.NONE with no engine, workspaces or connections, and both connected
	''' flags False. GetHandle with recreate False therefore rejects both workspaces until a
	''' database has been opened.
	''' </summary>
	Public Sub New()
		'Default constructor
		Me.SetConnectionMode(ZenneRo.Constants.ConnectionMode.NONE)
		accountingSoftwareInterface = Nothing
		workspaces = Nothing
		connection = Nothing
		exclusiveConnection = Nothing
		sageLockFileExists = False
		MYOBLockFileExists = False
		productYear = 0
	End Sub

	Friend Shared Function IsCompanyCheckEnabled() As Boolean
		Return usesMultiInstanceSage
	End Function

	Friend Shared Sub SetCompanyCheckEnabled(ByVal state As Boolean)
		usesMultiInstanceSage = state
	End Sub

	Friend Shared Function GetAllowedCompanyIds() As List(Of Integer)
		Return supportedMultiInstanceYears
	End Function

	''' <summary>
	''' Stores the caller's list reference itself, so later changes to that list change what
	''' ConnectSession accepts.
	''' </summary>
	Friend Shared Sub SetAllowedCompanyIds(ByVal values As List(Of Integer))
		supportedMultiInstanceYears = values
	End Sub

	Friend Shared Function IsFlagCheckEnabled() As Boolean
		Return requiresNonEnterpriseSage
	End Function

	Friend Shared Sub SetFlagCheckEnabled(ByVal state As Boolean)
		requiresNonEnterpriseSage = state
	End Sub

	Friend Shared Function GetAllowedFlags() As List(Of Integer)
		Return supportedNonEnterpriseSageProductTypes
	End Function

	Friend Shared Sub SetAllowedFlags(ByVal values As List(Of Integer))
		supportedNonEnterpriseSageProductTypes = values
	End Sub

	Friend Function GetConnectionMode() As ZenneRo.Constants.ConnectionMode
		Return _accountingSoftware
	End Function

	Friend Sub SetConnectionMode(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode)
		Me._accountingSoftware = _accountingSoftware
	End Sub

	Private Shared ReadOnly Property exe() As String
		Get
			Return sageExecutable
		End Get
	End Property

	Private Shared Sub setSageExecutableFilename(ByVal fileName As String)
		sageExecutable = fileName
	End Sub

	Friend Shared Sub ApplyActiveSettingsKey(ByVal fileName As String)
		setSageExecutableFilename(fileName)
	End Sub

	''' <summary>
	''' Returns whatever InitialiseSession last stored, which is the login username; this is Nothing
	''' until the first login attempt reaches that point.
	''' </summary>
	Friend Shared Function GetSettingsKeyName() As String
		Return exe
	End Function

	''' <summary>
	''' wasExcluded True selects the exclusive workspace flag and False the shared one; GetHandle,
	''' sageLockFileIsExcluded and ReleaseSession use the same convention.
	''' </summary>
	Private Sub setLockFileExists(ByVal wasExcluded As Boolean, ByVal state As Boolean)
		If wasExcluded Then
			MYOBLockFileExists = state
		Else
			sageLockFileExists = state
		End If
	End Sub

	''' <summary>
	''' Returns the connected flag of the workspace chosen by wasExcluded, as InitialiseSession set
	''' it from the open call's result.
	''' </summary>
	Private Function sageLockFileIsExcluded(ByVal wasExcluded As Boolean) As Boolean
		If wasExcluded Then
			Return MYOBLockFileExists
		Else
			Return sageLockFileExists
		End If
	End Function

	''' <summary>
	''' Returns the shared or exclusive workspace object. With recreate False it throws unless the
	''' instance exists and the matching connected flag is True. With True only the instance must
	''' exist, so the field returned may still be Nothing before setLogon assigns it;
	''' InitialiseSession and setLogon rely on this because the flag is not yet set.
	''' </summary>
	Friend Shared Function GetHandle(ByVal wasExcluded As Boolean, ByVal recreateIfDeadObjectExceptionEncountered As Boolean) As Object
		Dim returnValue As Object

		If wasExcluded Then
			If _instance IsNot Nothing AndAlso (_instance.MYOBLockFileExists Or recreateIfDeadObjectExceptionEncountered) Then
				returnValue = _instance.exclusiveConnection
			Else
				Throw New InvalidRecordException(StringTable.GetString(-54040332))
			End If
		Else
			If _instance IsNot Nothing AndAlso (_instance.sageLockFileExists Or recreateIfDeadObjectExceptionEncountered) Then
				returnValue = _instance.connection
			Else
				Throw New InvalidRecordException(StringTable.GetString(-54040332))
			End If
		End If

		Return returnValue
	End Function

	''' <summary>
	''' Reads through the singleton with no Nothing check, so _instance must already have been
	''' created by ConnectSession or InitialiseSession.
	''' </summary>
	Friend Shared Function GetSageObject() As Object
		Return _instance.accountingSoftwareInterface
	End Function

	''' <summary>
	''' With a live instance this returns the cached productYear without touching the disk, even
	''' when it is still 0. Otherwise it reads the marker file at the company-suffixed path setting,
	''' falling back to the global setting when that read raises FatalException. A marker byte of 26
	''' yields 26.
	''' </summary>
	Friend Shared Function GetProductCode() As Integer
		If _instance IsNot Nothing Then
			Return _instance.productYear
		Else
			Try
				Return CInt(ReadSettingsFileMarker(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))))
			Catch ex As AdvantageCommonCode.FatalException
				Return CInt(ReadSettingsFileMarker(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54327060))))
			End Try
		End If
	End Function

	''' <summary>
	''' Keeps the default string unless the product code is 22 to 31, when the code is appended to a
	''' prefix. For example, 24 gives the prefix followed by "24", while 21 (an empty Case) and 32
	''' both keep the default.
	''' </summary>
	Friend Shared Function GetVersionSuffix() As String
		Dim name As String = StringTable.GetString(-54040810)
		Dim year As Integer = GetProductCode()

		Select Case year
			Case 21
			Case 22 To 31
				name = StringTable.GetString(-54040713) & CStr(year)
		End Select
		Return name
	End Function

	''' <summary>
	''' Company id -1 reads only the global key. Other ids read the company-suffixed key, and a
	''' FatalException from that read falls back to the global key.
	''' </summary>
	Friend Shared Function ReadCurrentSettingsKey() As String
		Dim returnValue As String = Nothing
		Try
			If Globals.CurrentCompany.GetId() = -1 Then
				returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54327060))
			Else
				returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
			End If
		Catch ex As AdvantageCommonCode.FatalException
			returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54327060))
		End Try
		Return returnValue
	End Function

	''' <summary>
	''' Same company-then-global fallback as ReadCurrentSettingsKey but without the -1 shortcut;
	''' these are the key names ConnectSession reads the username from for shared and global logins.
	''' </summary>
	Friend Shared Function ReadProductSettingsKey() As String
		Dim returnValue As String = Nothing
		Try
			returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040746) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
		Catch ex As AdvantageCommonCode.FatalException
			returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040661))
		End Try
		Return returnValue
	End Function

	''' <summary>
	''' Same fallback pattern, over the key names ConnectSession reads the password from for shared
	''' and global logins.
	''' </summary>
	Friend Shared Function ReadLegacySettingsKey() As String
		Dim returnValue As String = Nothing
		Try
			returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040682) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
		Catch ex As AdvantageCommonCode.FatalException
			returnValue = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54040597))
		End Try
		Return returnValue
	End Function

	''' <summary>
	''' Creates the singleton if needed and sets its mode. It then chooses dbPath, loads the engine,
	''' applies the product-code allow-list, and logs in through InitialiseSession unless the mode
	''' is _MYOB. wasExclusive selects both the workspace and the credential settings used.
	''' </summary>
	Friend Shared Sub ConnectSession(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode, ByVal settingsFromAccountingDBInstance As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean, ByVal errorOnExclusiveFailure As Boolean)
		If _instance Is Nothing Then
			_instance = New SageAccountsSession()
		End If

		_instance.SetConnectionMode(_accountingSoftware)

		'This must be first as it defines which database instance we will use.
		Dim dbPath As String = Nothing
		' The path comes from the company-suffixed setting when settings come from the accounting
		' DB instance, from the company data path for MINDEE and INTUIT_QBO, and from the global
		' setting otherwise. If the company's boolean flag is False, settings are reloaded and the
		' global flag is tested; if that is also False, connecting stops with a
		' RecoverableException.
		If settingsFromAccountingDBInstance Then
			If AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54504667) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())) = False Then
				AdvantageCommonCode.Settings.updateSettings()
				If AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54504667)) = False Then
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54040618), 4, referenceNumber, referenceSubNumber)
					Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54357208))
				End If
			End If

			dbPath = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
		ElseIf _accountingSoftware = ZenneRo.Constants.ConnectionMode.MINDEE Or _accountingSoftware = ZenneRo.Constants.ConnectionMode.INTUIT_QBO Then
			dbPath = Globals.CurrentCompany.GetDataPath()
		Else
			dbPath = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54327060))
		End If
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54041087), 5, referenceNumber, referenceSubNumber)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54040999) & dbPath, 6, referenceNumber, referenceSubNumber)
		' Loads the engine for dbPath's product code before any login, so GetProductCode below
		' returns the cached year. It also clears the connected flag of the chosen workspace.
		setAccountsDB(dbPath, wasExclusive)

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54041011) & CStr(GetProductCode()), 7, referenceNumber, referenceSubNumber)

		'If the desired accounting instance is not a licensed integration, throw a recoverable exception.
		If IsCompanyCheckEnabled() Then
			' For example, with an allowed list of {24, 25} and a product code of 26, a
			' RecoverableException naming 26 is thrown.
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54040916), 17031, referenceNumber, referenceSubNumber)
			If GetAllowedCompanyIds().Contains(GetProductCode()) = False Then
				Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54040938) & CStr(GetProductCode()) & StringTable.GetString(-54040896))
			End If
		End If

		' In _MYOB mode loadAccountsDB creates no engine object and no login happens here; the
		' method returns after the checks above.
		If _instance.GetConnectionMode() <> ZenneRo.Constants.ConnectionMode._MYOB Then
			Dim username As String
			Dim logonErrorReported As Boolean
			Dim staleRecordCleared As Boolean = False
			' The loop runs once, except when a stale login record has just been cleared; then
			' Continue Do retries the login once with the same settings.
			Do
				username = Nothing
				logonErrorReported = False
				Try
					Dim usernameSetting As String = Nothing
					Dim passwordSetting As String = Nothing

					' With accounting-DB settings, exclusive logins use one company-suffixed key
					' pair and shared logins another. MINDEE reuses the shared pair and INTUIT_QBO
					' the exclusive pair, and every other mode uses the global, unsuffixed keys.
					If settingsFromAccountingDBInstance Then
						If wasExclusive Then
							usernameSetting = StringTable.GetString(-54041108) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
							passwordSetting = StringTable.GetString(-54041152) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
						Else
							usernameSetting = StringTable.GetString(-54040746) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
							passwordSetting = StringTable.GetString(-54040682) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
						End If
					ElseIf _accountingSoftware = ZenneRo.Constants.ConnectionMode.MINDEE Then
						usernameSetting = StringTable.GetString(-54040746) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
						passwordSetting = StringTable.GetString(-54040682) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
					ElseIf _accountingSoftware = ZenneRo.Constants.ConnectionMode.INTUIT_QBO Then
						usernameSetting = StringTable.GetString(-54041108) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
						passwordSetting = StringTable.GetString(-54041152) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
					Else
						usernameSetting = StringTable.GetString(-54040661)
						passwordSetting = StringTable.GetString(-54040597)
					End If

					username = AdvantageCommonCode.Settings.getValue(usernameSetting)
					Dim password As String = AdvantageCommonCode.Settings.getValue(passwordSetting)
					InitialiseSession(_accountingSoftware, dbPath, username, password, settingsFromAccountingDBInstance, referenceNumber, referenceSubNumber, wasExclusive)
				Catch ex As System.Threading.ThreadAbortException
					Throw
				Catch ex As StoreException
					Throw
				Catch ex As AdvantageCommonCode.RecoverableException
					Throw
				Catch ex As Exception
					' MINDEE and INTUIT_QBO failures are rethrown unchanged and skip everything
					' below.
					If _accountingSoftware = ZenneRo.Constants.ConnectionMode.MINDEE Or _accountingSoftware = ZenneRo.Constants.ConnectionMode.INTUIT_QBO Then
						Throw
					End If
					' Settings are reloaded before the error is examined, so a retried login after
					' a cleared record reads fresh credential values.
					AdvantageCommonCode.Settings.updateSettings()
					' The queue record is only cleared when settings come from the accounting DB
					' instance and both the exception type and its message match exactly, and only
					' once: a record still reported after that goes on as a logon error below.
					If settingsFromAccountingDBInstance AndAlso Not staleRecordCleared AndAlso (ex.GetType().ToString() = StringTable.GetString(-54041564) And ex.Message = StringTable.GetString(-54041482)) Then
						'Clear the stale login record and try to connect again
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54041527) & username & StringTable.GetString(-54041411), 17019, referenceNumber, 0)
						' Removes the queue record named by the username; if the queue file cannot
						' be read, this throws SageAccountsExclusiveModeException and ends the
						' connect.
						setLockFile(dbPath, username, referenceNumber)
						staleRecordCleared = True
						Continue Do
					End If
					' The same exception type carrying either of two other messages is treated as
					' exclusive use and raised as SageAccountsExclusiveModeException.
					If ex.GetType().ToString() = StringTable.GetString(-54041564) And (ex.Message = StringTable.GetString(-54041361) Or ex.Message = StringTable.GetString(-54041802)) Then
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54041738), 17020, referenceNumber, 0)
						Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
					End If
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54041714) & ex.GetType().ToString() & StringTable.GetString(-54265416) & ex.Message & StringTable.GetString(-54041621), 17004, referenceNumber, referenceSubNumber)
					StartupChecks.Notify(referenceSubNumber, 17004, ex.ToString())
					' throwLogonError always throws. Its RecoverableException propagates
					' unchanged, while any other exception it raises, such as the
					' already-logged-in or exclusive-mode ones or a failed late-bound call, is
					' logged and wrapped in a RecoverableException.
					Try
						logonErrorReported = True
						_instance.throwLogonError(referenceNumber, GetSettingsKeyName(), referenceSubNumber)
					Catch recoverableEx As AdvantageCommonCode.RecoverableException
						Throw
					Catch innerEx As Exception
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54041934) & innerEx.GetType().ToString() & StringTable.GetString(-54265416) & innerEx.Message, 17010, referenceNumber, referenceSubNumber)
						Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54041934) & innerEx.GetType().ToString() & StringTable.GetString(-54265416) & innerEx.Message)
					End Try
				End Try
				' Reached only when InitialiseSession returned normally, since every catch path
				' above either throws or continues.
				Exit Do
			Loop

			' A login that returned without throwing can still leave the workspace unconnected
			' when the open call returned False. In that case the engine's last error is reported,
			' and any exception raised while reporting, including throwLogonError's own, is only
			' logged before a generic RecoverableException is thrown.
			If _instance Is Nothing OrElse _instance.sageLockFileIsExcluded(wasExclusive) = False Then
				Try
					If Not logonErrorReported Then
						If _instance Is Nothing Then
							Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54042313))
						End If
						_instance.throwLogonError(referenceNumber, GetSettingsKeyName(), referenceSubNumber)
					End If
				Catch ex As Exception
					Dim exceptionMessage As String = ex.Message
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54042267) & exceptionMessage, 17030, referenceNumber, referenceSubNumber)
				End Try

				Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54042217))
			End If
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54042140) & GetSettingsKeyName(), 9, referenceNumber, referenceSubNumber)
		End If
	End Sub

	''' <summary>
	''' Opens the database in the chosen workspace and validates it. The order matters:
	''' setAccountsDB loads the engine, setLogon checks registration and fetches the workspace, and
	''' the open call's result then sets the connected flag. checkShareFlags needs that flag because
	''' it calls GetHandle with recreate False.
	''' </summary>
	Friend Shared Sub InitialiseSession(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode, ByVal dbPath As String, ByVal username As String, ByVal password As String, ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean)
		If _instance Is Nothing Then _instance = New SageAccountsSession()

		setAccountsDB(dbPath, wasExclusive)
		setLogon(settingsSecure, referenceNumber, referenceSubNumber, wasExclusive)

		' The prefixed name is the fourth argument of the open call below, while the stored key
		' name becomes the plain username.
		Dim prefixedName As String = StartupChecks.PrefixMessage(username)
		ApplyActiveSettingsKey(username)

		'The password is not logged
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54042163) & dbPath & StringTable.GetString(-54042581) & username & StringTable.GetString(-54478321), 8, referenceNumber, referenceSubNumber)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54042585), 17027, referenceNumber, referenceSubNumber)
		' With recreate True this throws only when no instance exists; its result is discarded.
		GetHandle(wasExclusive, True)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54042610) & username & StringTable.GetString(-54042530) & dbPath, 17001, referenceNumber, referenceSubNumber)

		' The late-bound call on the workspace takes the path, username, password and prefixed
		' name; CBool of its result records whether this workspace is now connected.
		_instance.setLockFileExists(wasExclusive, CBool(CallByName(GetHandle(wasExclusive, True), StringTable.GetString(-54042553), CallType.Get, dbPath, username, password, prefixedName)))

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54042448) & _instance.sageLockFileIsExcluded(wasExclusive).ToString() & StringTable.GetString(-54042493), 17002, referenceNumber, referenceSubNumber)
		' For SAGE_50_WEB, SAGE_50_CLOUD and SAGE_50_HOSTED this may release the session and throw
		' StoreException, which ConnectSession rethrows without a retry.
		checkBlockedModes(_accountingSoftware)

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54042395), 17003, referenceNumber, referenceSubNumber)
		' Any share-flag failure, including the detailed RecoverableException that lists the
		' allowed flags, is logged and replaced by a RecoverableException with a fixed message.
		Try
			checkShareFlags(wasExclusive)
		Catch ex As Exception
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54034635) & ex.ToString(), 17029, referenceNumber, referenceSubNumber)
			Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54034674))
		End Try
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54034513), 17032, referenceNumber, referenceSubNumber)
	End Sub

	''' <summary>
	''' Clears the connected flag first, so GetHandle with recreate False rejects the workspace
	''' until a new open succeeds. The engine is created only when none is held, so a later call
	''' with a different path keeps the existing engine and product year.
	''' </summary>
	Private Shared Sub setAccountsDB(ByVal name As String, ByVal wasExclusive As Boolean)
		_instance.setLockFileExists(wasExclusive, False)

		'Load object if necessary
		If _instance.accountingSoftwareInterface Is Nothing Then
			_instance.loadAccountsDB(name)
		End If
	End Sub

	''' <summary>
	''' Registration is checked before any workspace is fetched. The workspaces collection is
	''' fetched once and cached, while each call replaces the exclusive or shared workspace field
	''' with a fresh lookup from it.
	''' </summary>
	Private Shared Sub setLogon(ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54034550), 17005, referenceNumber, referenceSubNumber)
		_instance.checkRegistration(settingsSecure, referenceNumber, referenceSubNumber)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54034458), 17006, referenceNumber, referenceSubNumber)

		If _instance.workspaces Is Nothing Then
			_instance.workspaces = CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54034482), CallType.Get)
		End If

		If wasExclusive Then
			_instance.exclusiveConnection = CallByName(_instance.workspaces, StringTable.GetString(-54034885), CallType.Get, StringTable.GetString(-54034892))
		Else
			_instance.connection = CallByName(_instance.workspaces, StringTable.GetString(-54034920), CallType.Get, StringTable.GetString(-54034923))
		End If

		CallByName(GetHandle(wasExclusive, True), StringTable.GetString(-54034939), CallType.Let, False)
		If settingsSecure Then
			CallByName(GetHandle(wasExclusive, True), StringTable.GetString(-54034939), CallType.Let, False)
		End If
	End Sub

	''' <summary>
	''' Throws UpdateRetryException when the engine reports itself unregistered and IsLicenced
	''' fails, unless settingsSecure is False and StartupChecks is enabled. A missing late-bound
	''' member maps to its own message; every other exception, including those thrown inside this
	''' Try, is logged and rethrown with a generic UpdateRetryException message.
	''' </summary>
	Private Sub checkRegistration(ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer)
		Try
			If CBool(Not CallByName(accountingSoftwareInterface, StringTable.GetString(-54034820), CallType.Get)) Then
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54034839), 17021, referenceNumber, referenceSubNumber)
				If Not IsLicenced() Then
					If settingsSecure Then
						Throw New UpdateRetryException(StringTable.GetString(-54034859))
					End If
					' With checks disabled the engine reference is dropped, so the next
					' setAccountsDB creates a fresh engine object.
					If Not StartupChecks.IsEnabled() Then
						accountingSoftwareInterface = Nothing
						Throw New UpdateRetryException(StringTable.GetString(-54034859))
					End If
				End If
			End If
		Catch ex As MissingMemberException
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54034722), 17022, referenceNumber, referenceSubNumber)
			Throw New UpdateRetryException(StringTable.GetString(-54035164))
		Catch ex As Exception
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54035025) & ex.ToString(), 17023, referenceNumber, referenceSubNumber)
			Throw New UpdateRetryException(StringTable.GetString(-54034975))
		End Try
	End Sub

	''' <summary>
	''' DocumentFileSync.AnyItemsMatch is evaluated only for the three listed modes. When it is
	''' True, the shared workspace is released along with the workspaces collection and engine
	''' object, then StoreException is thrown.
	''' </summary>
	Private Shared Sub checkBlockedModes(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode)
		If (_accountingSoftware = ZenneRo.Constants.ConnectionMode.SAGE_50_WEB Or _accountingSoftware = ZenneRo.Constants.ConnectionMode.SAGE_50_CLOUD Or _accountingSoftware = ZenneRo.Constants.ConnectionMode.SAGE_50_HOSTED) AndAlso DocumentFileSync.AnyItemsMatch() Then
			ReleaseSession(False, True, False)
			Throw New StoreException()
		End If
	End Sub

	''' <summary>
	''' Reads the workspace's share flag and, if that value is not allowed, builds a message naming
	''' the current flag and listing the allowed ones. It needs the connected flag set, since
	''' GetHandle is called with recreate False.
	''' </summary>
	Private Shared Sub checkShareFlags(ByVal wasExclusive As Boolean)
		If IsFlagCheckEnabled() Then
			Dim message As String
			Dim i As Integer
			Dim flagName As String
			Dim allowedList As String
			Dim shareFlag As ZenneRo.Constants.ShareFlags = CType(CInt(CallByName(GetHandle(wasExclusive, False), StringTable.GetString(-54035335), CallType.Get)), ZenneRo.Constants.ShareFlags)

			If Not GetAllowedFlags().Contains(CInt(shareFlag)) Then
				message = StringTable.GetString(-54035342)
				' READ_WRITE has an empty Case and adds no name; values outside the listed cases
				' add nothing either.
				Select Case shareFlag
					Case ZenneRo.Constants.ShareFlags.EXCLUSIVE
						message &= StringTable.GetString(-54035268)
					Case ZenneRo.Constants.ShareFlags.WRITE
						message &= StringTable.GetString(-54035284)
					Case ZenneRo.Constants.ShareFlags.READ
						message &= StringTable.GetString(-54035304)
					Case ZenneRo.Constants.ShareFlags.SHARED
						message &= StringTable.GetString(-54035316)
					Case ZenneRo.Constants.ShareFlags.READ_WRITE
				End Select

				allowedList = String.Empty
				For i = 0 To GetAllowedFlags().Count - 1
					flagName = String.Empty
					Select Case GetAllowedFlags()(i)
						Case ZenneRo.Constants.ShareFlags.EXCLUSIVE
							flagName = StringTable.GetString(-54035214)
						Case ZenneRo.Constants.ShareFlags.WRITE
							flagName = StringTable.GetString(-54035229)
						Case ZenneRo.Constants.ShareFlags.READ
							flagName = StringTable.GetString(-54035236)
						Case ZenneRo.Constants.ShareFlags.SHARED
							flagName = StringTable.GetString(-54035263)
						Case ZenneRo.Constants.ShareFlags.READ_WRITE
					End Select

					' The separators depend on position. With allowed flags {EXCLUSIVE, WRITE,
					' READ}, indices 0 and 1 take the first leading string and the middle
					' separator, and index 2 takes a different leading string and the closing one.
					' A one-item list takes the first leading string with the closing one.
					If i = GetAllowedFlags().Count - 1 AndAlso i > 0 Then
						allowedList &= StringTable.GetString(-54035660) & flagName & StringTable.GetString(-54301312)
					ElseIf i = GetAllowedFlags().Count - 1 Then
						allowedList &= StringTable.GetString(-54301985) & flagName & StringTable.GetString(-54301312)
					Else
						allowedList &= StringTable.GetString(-54301985) & flagName & StringTable.GetString(-54370969)
					End If
				Next

				message = message & StringTable.GetString(-54035680) & allowedList
				Throw New AdvantageCommonCode.RecoverableException(message)
			End If
		End If
	End Sub

	'Creates the engine object for the installed product year
	Private Sub loadAccountsDB(ByVal name As String)
		' The object name passed to CreateObject is this prefix plus the product code; a code of
		' 26 gives the prefix followed by "26".
		Dim objectName As String = StringTable.GetString(-54035607)
		' productYear is cached before GetProductCode is called below, so that call returns it
		' instead of reading settings.
		productYear = CInt(ReadSettingsFileMarker(name))

		If _instance.GetConnectionMode() <> ZenneRo.Constants.ConnectionMode._MYOB Then
			Dim accountingSageProductYear As String = GetProductCode().ToString()
			objectName &= accountingSageProductYear
			Try
				accountingSoftwareInterface = CreateObject(objectName, String.Empty)
			Catch ex As Exception
				accountingSoftwareInterface = Nothing
				' On failure the engine reference stays Nothing, so the next setAccountsDB tries
				' again; the product code travels with the exception.
				Throw New RecoverableDetailException(StringTable.GetString(-54035624) & objectName & StringTable.GetString(-54035533) & accountingSageProductYear & StringTable.GetString(-54035904) & ex.ToString(), accountingSageProductYear)
			End Try
		End If
	End Sub

	''' <summary>
	''' Reads the first byte of the file named by connFile plus a fixed suffix and returns it as a
	''' decimal string; a byte of 26 gives "26", and an empty file leaves the buffer at 0 and gives
	''' "0". A missing file throws at once. Open or read failures are retried for up to 20 attempts,
	''' 100 ms apart (about two seconds), before a RecoverableException.
	''' </summary>
	Friend Shared Function ReadSettingsFileMarker(ByVal connFile As String) As String
		Dim file As String = connFile & StringTable.GetString(-54035798)

		Dim fs As System.IO.FileStream = Nothing
		Dim br As Byte() = New Byte(0) {}

		'See if the file exists.  If not, exit.
		If System.IO.File.Exists(file) = False Then
			Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54035811) & file & StringTable.GetString(-54035747))
		End If

		Dim errorCount As Integer = 0
		Do
			Try
				' Read only, sharing write, so the engine may hold the marker open for writing.
				fs = New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
				fs.Read(br, 0, br.Length)
				Exit Do
			Catch ex As Exception
				errorCount += 1
				If errorCount >= 20 Then
					Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54035811) & file & StringTable.GetString(-54036162) & CStr(20) & StringTable.GetString(-54036177) & ex.Message)
				End If
				'Sleep 100 msecs.
				System.Threading.Thread.Sleep(100)
			Finally
				' Closing in Finally releases the stream after every attempt, so retries do not
				' leave earlier handles open.
				If fs IsNot Nothing Then
					fs.Close()
					fs = Nothing
				End If
			End Try
		Loop

		Return CStr(br(0))
	End Function

	''' <summary>
	''' Reads 3 bytes and then the next 60 into the same buffer from offset 0, so the result is the
	''' 60 bytes that follow the first 3, decoded as CP-1252 and trimmed. There is no up-front
	''' existence check, so a missing file is retried 20 times like any other failure.
	''' </summary>
	Friend Shared Function ReadDtaHeader(ByVal connFile As String) As String
		Dim file As String = connFile & StringTable.GetString(-54035798)

		Dim fs As System.IO.FileStream = Nothing
		Dim br As Byte() = New Byte(59) {}
		Dim errorCount As Integer = 0

		Do
			Try
				fs = New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
				fs.Read(br, 0, 3)
				fs.Read(br, 0, 60)
				Exit Do
			Catch ex As Exception
				errorCount += 1
				If errorCount >= 20 Then
					Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54035811) & file & StringTable.GetString(-54036162) & CStr(20) & StringTable.GetString(-54036177) & ex.Message)
				End If
				'Sleep 100 msecs.
				System.Threading.Thread.Sleep(100)
			Finally
				If fs IsNot Nothing Then
					fs.Close()
					fs = Nothing
				End If
			End Try
		Loop

		Return Sage50FileLayout.ReadCp1252String(br, 0, 60).Trim()
	End Function

	'Removes the login record of the given name from the queue file.
	Private Shared Sub setLockFile(ByVal dbPath As String, ByVal name As String, ByVal referenceNumber As Short)
		Dim counter As Integer
		Dim fileObject As RecordFile
		Dim recs As List(Of Byte())
		Dim i As Integer
		Dim emptyRecord As Byte()
		Dim acctFile As String = dbPath & StringTable.GetString(-54036438)

		fileObject = Nothing
		recs = Nothing

		'Read all the contents of the file into our buffer.
		'This also serves the purpose of telling us if the file is locked or not.
		Try
			' Opening and reading every queue record also tests for a lock. Any failure is logged
			' and raised as SageAccountsExclusiveModeException, which ConnectSession passes on.
			fileObject = New RecordFile(acctFile, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.QUEUE))
			recs = fileObject.ReadRecords(-1, -1)
		Catch ex As Exception
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54036451) & name & StringTable.GetString(-54036355) & ex.Message, 17015, referenceNumber, 0)
			Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
		End Try
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54036384), 17016, referenceNumber, 0)

		'Scroll through each record; if we reach the name
		For counter = 0 To recs.Count - 1
			Try
				' The record's name field is decoded, trimmed, stripped of a fixed substring and
				' compared exactly with the login name.
				If Sage50FileLayout.ReadCp1252String(recs(counter), 2, 32).Trim().Replace(StringTable.GetString(-54443660), String.Empty) = name Then
					'The only record is overwritten with FF's, otherwise it is deleted.
					If recs.Count = 1 Then
						' RecordFile positions are 1-based, hence counter + 1. Only the first
						' matching record is removed, and a failure on one record is logged before
						' the scan moves to the next.
						emptyRecord = New Byte(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.QUEUE) - 1) {}
						For i = 0 To Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.QUEUE) - 1
							emptyRecord(i) = 255
						Next
						fileObject.WriteRecord(emptyRecord, CLng(counter + 1), RecordFile.DataFileWriteMode.OVERWRITE)
					Else
						fileObject.DeleteRecord(CLng(counter + 1))
					End If

					EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54036294) & name, 17017, referenceNumber, 0)
					Exit For
				End If
			Catch ex As Exception
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, StringTable.GetString(-54036451) & name & StringTable.GetString(-54036355) & ex.ToString(), 17018, referenceNumber, 0)
			End Try
		Next
	End Sub

	''' <summary>
	''' checks the queue file to determine if another process is using the company
	''' </summary>
	''' <param name="dbPath">file path where the company is located</param>
	''' <param name="referenceNumber">The value of the ref num from the calling process</param>
	Friend Shared Sub ValidateQueueRecords(ByVal dbPath As String, ByVal referenceNumber As Short)
		' Throws SageAccountsExclusiveModeException when the queue file cannot be read or when any
		' record's status code makes isLockFileDeleted return True. Since the per-record catch
		' also throws, the first blocking or unreadable record ends the scan.
		Dim counter As Integer
		Dim recs As List(Of Byte())
		Dim nameOfRecord As String = dbPath & StringTable.GetString(-54036438)

		recs = Nothing
		Try
			Dim fileObject As New RecordFile(nameOfRecord, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.QUEUE))
			recs = fileObject.ReadRecords(-1, -1)
		Catch ex As Exception
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54036317) & ex.Message, 17024, referenceNumber, 0)
			Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
		End Try

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54036260), 17025, referenceNumber, 0)

		For counter = 0 To recs.Count - 1
			Try
				' The status byte is read at the index that GetRecordSizeByKind returns for
				' RecordKind.STATUS_CODE.
				If isLockFileDeleted(CShort(recs(counter)(Sage50FileLayout.GetRecordSizeByKind(Sage50FileLayout.RecordKind.STATUS_CODE)))) Then
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54036706), 17027, referenceNumber, 0)
					Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
				End If
			Catch ex As Exception
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54036317) & ex.ToString(), 17026, referenceNumber, 0)
				Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
			End Try
		Next
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54036659), 17028, referenceNumber, 0)
	End Sub

	''' <summary>
	''' For example, code 1 blocks at any product code. Code 14 blocks at product code 25, but not
	''' at 26, because it is also in advDBBDE. Code 4 never blocks.
	''' </summary>
	Private Shared Function isLockFileDeleted(ByVal recordNumber As Short) As Boolean
		Dim returnValue As Boolean = advDBSQL.Contains(recordNumber)
		If returnValue AndAlso GetProductCode() >= 26 AndAlso advDBBDE.Contains(recordNumber) Then
			returnValue = False
		End If
		Return returnValue
	End Function

	''' <summary>
	''' Looks up the serial number and activation key stored for the current product code and asks
	''' the engine to validate them.
	''' </summary>
	Friend Shared Function IsLicenced() As Boolean
		Dim year As String = CStr(GetProductCode())
		Dim serialNumber As String = AdvantageCommonCode.Licencing.Licence.getSerialNumber(CInt(year))
		Dim activationKey As String = AdvantageCommonCode.Licencing.Licence.getActivationKey(CInt(year))
		Return ValidateLicence(serialNumber, activationKey)
	End Function

	Friend Shared Function ValidateLicence(ByVal serialNumber As String, ByVal keyCode As String) As Boolean
		' Requires a loaded engine object: the validation is a late-bound call on it with the two
		' values, two fixed strings and 11.
		Return CBool(CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54036562), CallType.Get, serialNumber, keyCode, StringTable.GetString(-54036581), StringTable.GetString(-54036489), 11))
	End Function

	''' <summary>
	''' used to release the workspace and the engine object
	''' </summary>
	''' <param name="wasExcluded"></param>
	''' <param name="resetConnExcluded"></param>
	''' <param name="logout"></param>
	Friend Shared Sub ReleaseSession(ByVal wasExcluded As Boolean, ByVal resetConnExcluded As Boolean, ByVal logout As Boolean)
		' The product code is read before anything is released, so the licence check after logout
		' uses the year that was open; that check runs only for codes of 21 and above.
		Dim previousYear As Integer = GetProductCode()

		'If the db is logged in, release it.
		If _instance IsNot Nothing AndAlso _instance.sageLockFileIsExcluded(wasExcluded) Then
			' The workspace is closed only when its connected flag is set; resetConnExcluded then
			' also releases the workspaces collection and the engine object.
			_instance.releaseLockFile(resetConnExcluded, wasExcluded)
		End If

		If resetConnExcluded Then
			Dim o As Object = _instance
			SystemHelpers.ReleaseComObject(o)
			_instance = CType(o, SageAccountsSession)
			SystemHelpers.CollectGarbage()
		End If

		If logout AndAlso previousYear >= 21 Then
			StartupChecks.CheckLicense()
		End If
	End Sub

	Private Sub releaseLockFile(ByVal releaseObjects As Boolean, ByVal wasExclusive As Boolean)
		' Closes the workspace with a late-bound method call, ignoring any failure, then releases
		' its COM reference. GetHandle is called with recreate False, so the connected flag must
		' be set, which ReleaseSession checks first.
		If GetHandle(wasExclusive, False) IsNot Nothing Then
			Try
				CallByName(GetHandle(wasExclusive, False), StringTable.GetString(-54036514), CallType.Method)
			Catch ex As Exception
			End Try
			Dim obj As Object = GetHandle(wasExclusive, False)
			SystemHelpers.ReleaseComObject(obj)
		End If

		If releaseObjects Then
			SystemHelpers.ReleaseComObject(workspaces)
			SystemHelpers.ReleaseComObject(accountingSoftwareInterface)
			' Clearing the engine reference makes the next setAccountsDB create a fresh engine
			' object.
			accountingSoftwareInterface = Nothing
		End If
		SystemHelpers.CollectGarbage()
	End Sub

	''' <summary>
	''' Releases the shared session with its engine objects, then closes the accounting software;
	''' RecoverableException from either step is ignored, so both steps always run.
	''' </summary>
	Friend Shared Sub ResetSession()
		Try
			ReleaseSession(False, True, False)
		Catch ex As AdvantageCommonCode.RecoverableException
		End Try

		Try
			RecordExceptions.EmptyPlaceholder.CloseAccountingSoftware()
		Catch ex1 As AdvantageCommonCode.RecoverableException
		End Try
	End Sub

	''' <summary>
	''' Always ends in an exception, because throwLogonError reports the engine's last error and
	''' throws.
	''' </summary>
	Friend Shared Sub LogoutOfCompany(ByVal referenceNumber As Short, ByVal username As String, ByVal referenceSubNumber As Integer)
		_instance.throwLogonError(referenceNumber, username, referenceSubNumber)
	End Sub

	'Reads the last error of the engine object and throws it.
	Private Sub throwLogonError(ByVal referenceNumber As Short, ByVal username As String, ByVal referenceSubNumber As Integer)
		' Builds a message from the engine's last error and always throws. With no instance, no
		' engine or no error object, a fixed message is used. Code 23 throws
		' SageAccountsAlreadyLoggedInException naming the user, and 24 throws
		' SageAccountsExclusiveModeException, both without logging. Code 26 gets a fixed message,
		' while 22, 25 and 31 combine two engine properties with fixed text. Any other code
		' reports the code plus any non-empty detail, and these messages are logged and thrown as
		' RecoverableException.
		Dim message As String

		If _instance Is Nothing Then
			message = StringTable.GetString(-54042313)
		ElseIf _instance.accountingSoftwareInterface Is Nothing Then
			message = StringTable.GetString(-54036533)
		ElseIf CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54036881), CallType.Get) Is Nothing Then
			message = StringTable.GetString(-54036904)
		Else
			Dim errorCode As Object = CallByName(CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54036746), CallType.Get), StringTable.GetString(-54036765), CallType.Get)
			If errorCode = 23 Then
				Throw New AdvantageCommonCode.SageAccountsAlreadyLoggedInException(StringTable.GetString(-54036772) & username & StringTable.GetString(-54037080))
			End If
			If errorCode = 24 Then
				Throw New AdvantageCommonCode.SageAccountsExclusiveModeException()
			End If
			If errorCode = 26 Then
				message = StringTable.GetString(-54037043)
			ElseIf errorCode = 31 OrElse errorCode = 22 OrElse errorCode = 25 Then
				message = CStr(StringTable.GetString(-54037718) & CallByName(CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54037648), CallType.Get), StringTable.GetString(-54412693), CallType.Get) & StringTable.GetString(-54265421) & CallByName(CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54037651), CallType.Get), StringTable.GetString(-54036765), CallType.Get) & StringTable.GetString(-54298159) & ControlChars.Lf & ControlChars.Lf & StringTable.GetString(-54037658) & StringTable.GetString(-54299127) & StringTable.GetString(-54037615))
			Else
				message = CStr(StringTable.GetString(-54037509) & CallByName(CallByName(_instance.accountingSoftwareInterface, StringTable.GetString(-54037951), CallType.Get), StringTable.GetString(-54036765), CallType.Get) & StringTable.GetString(-54301312))
				Dim details As String = CStr(CallByName(CallByName(accountingSoftwareInterface, StringTable.GetString(-54037830), CallType.Get), StringTable.GetString(-54412693), CallType.Get))
				If details <> String.Empty Then
					message = message & StringTable.GetString(-54037833) & details
				End If
			End If
		End If

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, message, 17033, referenceNumber, referenceSubNumber)
		Throw New AdvantageCommonCode.RecoverableException(message)
	End Sub

End Class
