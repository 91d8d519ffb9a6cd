Imports System.Reflection
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.ServiceProcess
Imports Microsoft.Win32


Partial Friend Module UtilityHelpers


  ''' <summary>
  ''' Appends str_name plus a resource message when str is Nothing or empty, while whitespace-only
  ''' text passes; messages must be an existing list because it is never created here.
  ''' </summary>
  Friend Sub ValidateNotEmpty(ByVal str As String, ByVal str_name As String, ByRef messages As List(Of String))
    If str Is Nothing OrElse str.Equals(String.Empty) Then
      messages.Add(str_name + ResourceStrings.GetString(853008131))
    End If
  End Sub

  ''' <summary>
  ''' Same pattern and same resource message for numbers: a negative value is reported, and zero
  ''' passes.
  ''' </summary>
  Friend Sub ValidateNonNegative(ByVal str As Double, ByVal str_name As String, ByRef messages As List(Of String))
    If str < 0 Then
      messages.Add(str_name + ResourceStrings.GetString(853008131))
    End If
  End Sub

  ''' <summary>
  ''' A default UTF8Encoding replaces invalid byte sequences with U+FFFD instead of throwing.
  ''' </summary>
  Friend Function DecodeUtf8(ByVal bytes As Byte()) As String
    Dim enc As New UTF8Encoding()
    Dim ret As String = enc.GetString(bytes)
    Return ret
  End Function

  Friend Function DecodeWindows1252(ByVal bytes As Byte()) As String
    Return System.Text.Encoding.GetEncoding(1252).GetString(bytes)
  End Function

  Friend Function EncodeUtf8(ByVal str As String) As Byte()
    Dim enc As New UTF8Encoding()
    Dim bytes As Byte() = enc.GetBytes(str)
    Return bytes
  End Function

  ''' <summary>
  ''' Creates the directory if it is missing. IO and permission failures become a
  ''' RecoverableException with the path placed between two resource strings, and other exceptions,
  ''' such as ArgumentException for a malformed path, pass through unchanged.
  ''' </summary>
  Friend Sub EnsureDirectory(ByVal path As String)

    Try
      If (Not Directory.Exists(path)) Then
        Directory.CreateDirectory(path)
      End If
    Catch ioex As IOException
      Throw New RecoverableException(ResourceStrings.GetString(853008180) & path & ResourceStrings.GetString(853008085))


    Catch uaex As UnauthorizedAccessException
      Throw New RecoverableException(ResourceStrings.GetString(853008180) & path & ResourceStrings.GetString(853008010))

    End Try
  End Sub

  Friend Function BuildTimestampTag() As String
    Return ResourceStrings.GetString(852993749) & Now.ToString(ResourceStrings.GetString(852999961)) & ResourceStrings.GetString(852985556)
  End Function

  ''' <summary>
  ''' Tests the decimal text of day against six resource-defined endings in order and returns the
  ''' suffix paired with the first match. Because matching uses EndsWith, the order of the checks
  ''' decides the result when two endings fit. The first three cases and the fallback return the
  ''' same string.
  ''' </summary>
  Friend Function GetOrdinalSuffix(ByVal day As Integer) As String
    If day.ToString().EndsWith(ResourceStrings.GetString(853007823)) Then
      Return ResourceStrings.GetString(853007862)
    ElseIf day.ToString().EndsWith(ResourceStrings.GetString(853007841)) Then
      Return ResourceStrings.GetString(853007862)
    ElseIf day.ToString().EndsWith(ResourceStrings.GetString(853007848)) Then
      Return ResourceStrings.GetString(853007862)
    ElseIf day.ToString().EndsWith(ResourceStrings.GetString(852986301)) Then
      Return ResourceStrings.GetString(853007763)
    ElseIf day.ToString().EndsWith(ResourceStrings.GetString(853007770)) Then
      Return ResourceStrings.GetString(853007746)
    ElseIf day.ToString().EndsWith(ResourceStrings.GetString(853007757)) Then
      Return ResourceStrings.GetString(853007797)
    End If

    Return ResourceStrings.GetString(853007862)
  End Function

  ''' <summary>
  ''' ReleaseComObject returns the wrapper's remaining reference count, so looping until it reaches
  ''' 0 frees the COM object now rather than at finalization; obj is ByRef and ends as Nothing on
  ''' every path, even when the release throws.
  ''' </summary>
  Friend Sub ReleaseComObject(ByRef obj As Object)

    Try
      If Not obj Is Nothing Then
        Dim cont As Integer = 0
        Do
          cont = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)

        Loop While cont > 0
      End If

      obj = Nothing

    Catch
      obj = Nothing

    Finally
      GC.Collect()

    End Try

  End Sub

  ''' <summary>
  ''' Waiting for queued finalizers before collecting lets objects that became unreachable through
  ''' those finalizers be reclaimed in this pass; any exception is swallowed.
  ''' </summary>
  Friend Sub CollectGarbage()

    Try
      GC.WaitForPendingFinalizers()
      GC.Collect()

    Catch

    End Try

  End Sub

  Friend Function ToSafeString(ByVal anyObj As Object) As String
    If anyObj Is Nothing Then
      Return String.Empty
    Else
      Return anyObj.ToString()
    End If
  End Function

  ''' <summary>
  ''' FormKD decomposition splits accented letters into a base letter plus combining marks, and the
  ''' filter then keeps chars below 128, so an accented e becomes e; characters with no ASCII
  ''' decomposition are dropped.
  ''' </summary>
  Private Function removeNON_ASCII_CHARS(ByVal str As String) As String

    Dim acum As New StringBuilder()
    acum.Append(str.Normalize(System.Text.NormalizationForm.FormKD).Where(Function(c As Char)
                                                                            Return AscW(c) < 128
                                                                          End Function).ToArray())
    Return acum.ToString()

  End Function


  ''' <summary>
  ''' Drops control characters except the two resource-defined ones kept by the test below; Nothing
  ''' returns Nothing.
  ''' </summary>
  Public Function RemoveControlChars(ByVal str As String) As String
    If str Is Nothing Then
      Return Nothing
    End If

    Dim acum As New StringBuilder()
    For Each c As Char In str.ToCharArray()

      If (Not Char.IsControl(c)) Or c.ToString().Equals(ResourceStrings.GetString(852984110)) Or c.ToString().Equals(ResourceStrings.GetString(853007804)) Then
        acum.Append(c)
      End If

    Next

    Return acum.ToString()

  End Function

  ''' <summary>
  ''' Starts the service again only if it reached Stopped; the result reports whether the stop
  ''' succeeded, not the start, and Using disposes the controller.
  ''' </summary>
  Friend Function RestartService(ByVal serviceName As String) As Boolean
    Using sc As ServiceController = getServiceController(serviceName)
      Dim result As Boolean = CBool(waitStop(sc))

      If result = True Then sc.Start()

      Return result
    End Using
  End Function

  ''' <summary>
  ''' Same stop-and-wait as RestartService without the restart; True means the service reached
  ''' Stopped within the wait.
  ''' </summary>
  Friend Function TryStopService(ByVal serviceName As String) As Boolean
    Using sc As ServiceController = getServiceController(serviceName)
      Return CBool(waitStop(sc))
    End Using
  End Function

  Friend Sub StartService(ByVal serviceName As String)
    Using sc As ServiceController = getServiceController(serviceName)
      sc.Start()
    End Using
  End Sub

  ''' <summary>
  ''' Requests a stop only when the service is Running and accepts stops, then polls every 0.2 s for
  ''' at most 30 / 0.2 = 150 polls, about 30 s. An already stopped service returns True at once, and
  ''' one that cannot stop is waited on and then yields False. The Boolean comes back boxed as
  ''' Object, and callers use CBool on it.
  ''' </summary>
  Private Function waitStop(ByVal sc As System.ServiceProcess.ServiceController) As Object

    If ((sc.Status = ServiceControllerStatus.Running) And sc.CanStop) Then sc.Stop()
    sc.Refresh()

    Dim threshold As Decimal = 30
    Dim HALF As Decimal = 0.2D

    Dim i As Integer = 0
    While (Not sc.Status = ServiceControllerStatus.Stopped) And
           (i < (threshold / HALF))
      ' CInt(0.2 * 1000) = 200 ms per poll.
      Thread.Sleep(CInt(HALF * 1000))
      i += 1
      sc.Refresh()
    End While

    If sc.Status <> ServiceControllerStatus.Stopped Then
      Return False
    Else
      Return True
    End If

  End Function

  Private Function getServiceController(ByVal sName As String) As ServiceController
    Return New ServiceController(sName)
  End Function


  ''' <summary>
  ''' Opens the subkey read-only in the given hive and registry view and returns the value through
  ''' CStr. Any exception leaves String.Empty; for example, a missing key makes OpenSubKey return
  ''' Nothing, and the GetValue call on it throws.
  ''' </summary>
  Friend Function ReadRegistryValue(ByVal regHive As RegistryHive, ByVal regView As RegistryView, ByVal path As String, ByVal property_name As String) As String
    Dim ret As String = String.Empty
    Try
      Using key As RegistryKey = RegistryKey.OpenBaseKey(regHive, regView).OpenSubKey(path, False)
        ret = CStr(key.GetValue(property_name))
      End Using
    Catch
    End Try

    Return ret
  End Function

  ''' <summary>
  ''' True only when the subkey opens; any exception, such as a security failure, is swallowed and
  ''' reported as False.
  ''' </summary>
  Friend Function RegistryKeyExists(ByVal regHive As RegistryHive, ByVal regView As RegistryView, ByVal path As String) As Boolean
    Dim exists As Boolean = False

    Try

      Using ret As RegistryKey = RegistryKey.OpenBaseKey(regHive, regView).OpenSubKey(path)

        If (Not ret Is Nothing) Then
          exists = True
        End If

      End Using

    Catch
    End Try

    Return exists
  End Function

  ''' <summary>
  ''' Created lazily and reused, so rapid calls do not each seed a new Random from the same clock
  ''' value.
  ''' </summary>
  Private num As Random = Nothing
  ''' <summary>
  ''' max is inclusive because Random.Next excludes its upper bound: NextRandom(1, 6) yields 1 to 6.
  ''' A max of Integer.MaxValue overflows max + 1 and throws under VB's default checked arithmetic.
  ''' </summary>
  Friend Function NextRandom(ByVal min As Integer, ByVal max As Integer) As Integer

    If num Is Nothing Then
      num = New Random()
    End If

    Return num.Next(min, max + 1)
  End Function

  ''' <summary>
  ''' Truncates toward zero on the absolute value, then restores the sign. For example, -3.14159 at
  ''' precision 2 gives 3.14159 * 100 = 314.159, truncated to 314, then 314 / 100 = 3.14, so the
  ''' result is -3.14. A negative precision truncates left of the point, so 1234 at -2 gives 12.34,
  ''' then 12, then 1200.
  ''' </summary>
  Public Function TruncateDecimal(ByVal value As Decimal, ByVal precision As Integer) As Decimal
    Dim step_ As Double
    Dim tmp As Double
    Dim is_negative As Boolean = value < 0
    If (is_negative) Then value = Math.Abs(value)

    step_ = Math.Pow(10, precision)

    tmp = CDbl(Decimal.Truncate(value * CDec(step_)))

    TruncateDecimal = CDec(tmp) / CDec(step_)

    If (is_negative) Then TruncateDecimal = -TruncateDecimal

  End Function

  ''' <summary>
  ''' Looks first for a public instance property declared on the object's own type and then for an
  ''' inherited one. For a name redeclared with Shadows, the first search finds the derived
  ''' property, while the broad search alone would throw AmbiguousMatchException. Such an exception
  ''' is logged and Nothing is returned. A Nothing any_obj throws before the Try.
  ''' </summary>
  Friend Function FindProperty(ByVal any_obj As Object, ByVal property_name As String) As PropertyInfo

    Dim pi As PropertyInfo = Nothing
    Dim objType As Type = any_obj.GetType()

    Try
      pi = objType.GetProperty(property_name, BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
      If (pi Is Nothing) Then
        pi = objType.GetProperty(property_name, BindingFlags.Public Or BindingFlags.Instance)
      End If
    Catch
      AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853007780) + property_name + ResourceStrings.GetString(853007733) + objType.Name, 18111, 0, 0)
    End Try

    Return pi

  End Function

  Partial Friend Class ScheduledTask
    Implements IDisposable

    ''' <summary>
    ''' Stores callback, name and interval in seconds, then arms the timer through reset(0), so the
    ''' first firing comes Interval seconds after construction.
    ''' </summary>
    Friend Sub New(ByVal cb As Action, ByVal timerName As String, ByVal seconds As Integer)

      Callback = cb
      Name = timerName
      Interval = seconds

      reset(0)

    End Sub
    Protected ReadOnly Callback As Action
    Protected Interval As Integer
    Protected ReadOnly Name As String
    ''' <summary>
    ''' Counts timer firings; OnTimer adds one even when the task is disabled or has no callback,
    ''' and reset overwrites it.
    ''' </summary>
    Protected ElapsedTicks As Long

    Protected TimerHandle As System.Threading.Timer


    ' Public implementation of Dispose pattern callable by consumers.
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub


    Protected IsEnabled As Object = True

    ''' <summary>
    ''' Starts the timer afresh: the callback runs once, Interval seconds from now, while the task
    ''' is enabled. ticks is the count of runs so far.
    ''' </summary>
    Protected Sub reset(ByVal ticks As Long)
      ElapsedTicks = ticks
      ' Disposing the old timer first leaves one pending timer per task. An Interval of 0 fires at
      ' once, and a negative Interval makes the product fall below -1, so the Timer constructor
      ' throws ArgumentOutOfRangeException.
      If TimerHandle IsNot Nothing Then TimerHandle.Dispose()
      TimerHandle = New System.Threading.Timer(AddressOf OnTimer, Nothing, Interval * 1000, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so a callback that touches forms must marshal to the UI thread
    ''' itself.
    ''' </summary>
    Private Sub OnTimer(ByVal state As Object)
      ElapsedTicks += 1
      If IsEnabled AndAlso Callback IsNot Nothing Then Callback.Invoke()
    End Sub

    ''' <summary>
    ''' The timer is disposed only when disposing is True, but the field is cleared either way, so a
    ''' second Dispose finds nothing to release.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If disposing AndAlso TimerHandle IsNot Nothing Then TimerHandle.Dispose()
      TimerHandle = Nothing
    End Sub

  End Class

  ''' <summary>
  ''' Adds DelayMs, set from delay after the base constructor; its reset(0) replaces the timer the
  ''' base constructor created and restarts the countdown.
  ''' </summary>
  Friend Class IntervalTask
    Inherits ScheduledTask

    Protected ReadOnly DelayMs As Integer

    Friend Sub New(ByVal cb As Action, ByVal timerName As String, ByVal seconds As Integer, ByVal delay As Integer)
      MyBase.New(cb, timerName, seconds)

      DelayMs = delay

      reset(0)
    End Sub

  End Class

  Friend NotInheritable Class ConditionalTask
    Inherits IntervalTask

    Private ReadOnly do_if As Action
    Private ReadOnly cancel_if As Action
    Private ReadOnly cancelif As Func(Of Boolean)

    ''' <summary>
    ''' Passes Nothing as the base callback, so OnTimer only counts ticks; max becomes DelayMs, the
    ''' three delegates are stored, and reset(0) restarts the timer once more.
    ''' </summary>
    Friend Sub New(ByVal nm As String, ByVal seconds As Integer, ByVal max As Integer, ByVal cancel_if As Func(Of Boolean), ByVal do_if As Action, ByVal cancel_if_cancel As Action)
      MyBase.New(Nothing, nm, seconds, max)

      Me.cancelif = cancel_if
      Me.do_if = do_if
      Me.cancel_if = cancel_if_cancel

      reset(0)
    End Sub

  End Class

End Module
