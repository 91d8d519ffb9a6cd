Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports AdvantageCommonCode

Module CommonHelpers

  ''' <summary>
  ''' Shared generator that NextRandom creates on first use and then reuses, so repeated calls draw
  ''' from one seeded sequence rather than from new generators created close together.
  ''' </summary>
  Private _random As Random = Nothing

#Region " Validation "

  ''' <summary>
  ''' Adds fieldName followed by a resource message to the caller's list when value is Nothing or
  ''' empty; whitespace-only strings pass. The list is only added to, so callers must pass one that
  ''' already exists.
  ''' </summary>
  Friend Sub ValidateNotEmpty(ByVal value As String, ByVal fieldName As String, ByRef errors As List(Of String))
    If value Is Nothing OrElse value.Equals(String.Empty) Then
      errors.Add(fieldName & ResourceStrings.GetString(-96023258))
    End If
  End Sub

  ''' <summary>
  ''' A negative value such as -0.5 adds fieldName plus a resource message to the list; zero and
  ''' positive values pass.
  ''' </summary>
  Friend Sub ValidateNonNegative(ByVal value As Double, ByVal fieldName As String, ByRef errors As List(Of String))
    If value < 0 Then
      errors.Add(fieldName & ResourceStrings.GetString(-96023258))
    End If
  End Sub

#End Region

#Region " Text "

  Friend Function DecodeUtf8(ByVal bytes As Byte()) As String
    Return New UTF8Encoding().GetString(bytes)
  End Function

  Friend Function DecodeWindows1252(ByVal bytes As Byte()) As String
    Return Encoding.GetEncoding(1252).GetString(bytes)
  End Function

  Friend Function EncodeUtf8(ByVal text As String) As Byte()
    Dim bytes As Byte() = New UTF8Encoding().GetBytes(text)
    Return bytes
  End Function

  ''' <summary>
  ''' Builds the name from a resource prefix, the current local time formatted with a resource
  ''' pattern, and a resource ending. Two calls within the pattern's resolution return the same
  ''' name.
  ''' </summary>
  Friend Function CreateTimestampName() As String
    Return ResourceStrings.GetString(-96002262) & Now.ToString(ResourceStrings.GetString(-96023342)) & ResourceStrings.GetString(-96002286)
  End Function

  ''' <summary>
  ''' The suffix is chosen by testing the decimal text of number against six endings in order. The
  ''' first match wins, so the order of the ElseIf tests decides the suffix when more than one
  ''' ending fits, and a number that matches none gets the default suffix.
  ''' </summary>
  Friend Function GetOrdinalSuffix(ByVal number As Integer) As String

    Dim suffix As String

    If number.ToString().EndsWith(ResourceStrings.GetString(-96023359)) Then
      suffix = ResourceStrings.GetString(-96023350)
    ElseIf number.ToString().EndsWith(ResourceStrings.GetString(-96023373)) Then
      suffix = ResourceStrings.GetString(-96023350)
    ElseIf number.ToString().EndsWith(ResourceStrings.GetString(-96023364)) Then
      suffix = ResourceStrings.GetString(-96023350)
    ElseIf number.ToString().EndsWith(ResourceStrings.GetString(-96033199)) Then
      suffix = ResourceStrings.GetString(-96023387)
    ElseIf number.ToString().EndsWith(ResourceStrings.GetString(-96048446)) Then
      suffix = ResourceStrings.GetString(-96023378)
    ElseIf number.ToString().EndsWith(ResourceStrings.GetString(-96062223)) Then
      suffix = ResourceStrings.GetString(-96023401)
    Else
      suffix = ResourceStrings.GetString(-96023350)
    End If

    Return suffix

  End Function

  ''' <summary>
  ''' Turns Nothing into an empty string instead of throwing; any other object returns its own
  ''' ToString text.
  ''' </summary>
  Friend Function ToSafeString(ByVal value As Object) As String

    Dim text As String

    If value Is Nothing Then
      text = String.Empty
    Else
      text = value.ToString()
    End If

    Return text

  End Function

  Private Function RemoveNonAscii(ByVal text As String) As String

    Dim builder As New StringBuilder()

    With builder
      ' FormKD compatibility decomposition splits accented and compatibility characters into a
      ' base letter plus combining marks, so the filter below keeps the ASCII base letter and
      ' drops the marks; for example, an accented e becomes e.
      Dim normalized As String = text.Normalize(NormalizationForm.FormKD)
      .Append(normalized.Where(Function(c) AscW(c) < 128).ToArray())
    End With

    Return builder.ToString()

  End Function

  Public Function RemoveControlChars(ByVal text As String) As String

    ' Nothing is passed through unchanged rather than turned into an empty string.
    If text Is Nothing Then
      Return Nothing
    End If

    Dim builder As New StringBuilder()

    For Each c As Char In text.ToCharArray()
      ' Keeps every non-control character plus the two control characters matched by the resource
      ' strings, and drops all other control characters. Because Or does not short-circuit, both
      ' resource lookups run for every character.
      If Not Char.IsControl(c) Or c.ToString().Equals(ResourceStrings.GetString(-96023424)) Or c.ToString().Equals(ResourceStrings.GetString(-96062089)) Then
        builder.Append(c)
      End If
    Next

    Return builder.ToString()

  End Function

#End Region

#Region " Files "

  ''' <summary>
  ''' An existing directory is left alone. IOException and UnauthorizedAccessException become a
  ''' RecoverableException whose message carries the path and a cause-specific text; other
  ''' exceptions reach the caller unchanged.
  ''' </summary>
  Friend Sub EnsureDirectoryExists(ByVal path As String)

    Try
      If Not Directory.Exists(path) Then
        Directory.CreateDirectory(path)
      End If
    Catch ex As IOException
      Throw New RecoverableException(ResourceStrings.GetString(-96023271) & path & ResourceStrings.GetString(-96023048))
    Catch ex As UnauthorizedAccessException
      Throw New RecoverableException(ResourceStrings.GetString(-96023271) & path & ResourceStrings.GetString(-96023121))
    End Try

  End Sub

#End Region

#Region " Memory "

  ''' <summary>
  ''' comObject is ByRef so the caller's variable becomes Nothing even when the release fails. Each
  ''' Marshal.ReleaseComObject call lowers the wrapper's reference count by one and returns what
  ''' remains, so the loop repeats until zero. Errors are swallowed, and a collection is forced on
  ''' every path.
  ''' </summary>
  Friend Sub ReleaseComObject(ByRef comObject As Object)

    Try
      If comObject IsNot Nothing Then
        Dim remaining As Integer = 0
        Do
          remaining = Marshal.ReleaseComObject(comObject)
        Loop While remaining > 0
      End If
      comObject = Nothing
    Catch ex As Exception
      comObject = Nothing
    Finally
      GC.Collect()
    End Try

  End Sub

  Friend Sub CollectGarbage()

    Try
      ' Waiting first lets the finalizers of already unreachable objects run before the
      ' collection; any exception is ignored.
      GC.WaitForPendingFinalizers()
      GC.Collect()
    Catch ex As Exception
    End Try

  End Sub

#End Region

#Region " Services "

  ''' <summary>
  ''' The service is started only when StopService saw it reach Stopped, and a service that was
  ''' already stopped counts as stopped and is simply started. The result reports the stop, not
  ''' whether the start succeeded. Using disposes the controller on every path.
  ''' </summary>
  Friend Function RestartService(ByVal serviceName As String) As Boolean

    Using controller As ServiceController = GetServiceController(serviceName)
      Dim stopped As Boolean = CBool(StopService(controller))

      If stopped Then
        controller.Start()
      End If

      Return stopped
    End Using

  End Function

  Friend Function TryStopService(ByVal serviceName As String) As Boolean
    Using controller As ServiceController = GetServiceController(serviceName)
      Return CBool(StopService(controller))
    End Using
  End Function

  Friend Sub StartService(ByVal serviceName As String)
    Using controller As ServiceController = GetServiceController(serviceName)
      controller.Start()
    End Using
  End Sub

  Private Function StopService(ByVal controller As ServiceController) As Object

    ' Stop is requested only when the service is running and stoppable. Otherwise the method just
    ' waits, so a running service with CanStop False is reported as not stopped after the full
    ' wait.
    If controller.Status = ServiceControllerStatus.Running And controller.CanStop Then
      controller.Stop()
    End If

    controller.Refresh()

    ' 30 s divided by 0.2 s allows at most 150 polls of 200 ms each, about 30 seconds in all.
    ' Refresh is needed because Status keeps its cached value until it is refreshed.
    Dim timeoutSeconds As Decimal = 30
    Dim intervalSeconds As Decimal = 0.2D
    Dim attempts As Integer = 0

    While Not controller.Status = ServiceControllerStatus.Stopped And attempts < timeoutSeconds / intervalSeconds
      Thread.Sleep(CInt(intervalSeconds * 1000))
      attempts += 1
      controller.Refresh()
    End While

    If controller.Status <> ServiceControllerStatus.Stopped Then
      Return False
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' The constructor does not check the name; an unknown service appears as an exception when
  ''' Status is first read.
  ''' </summary>
  Private Function GetServiceController(ByVal serviceName As String) As ServiceController
    Return New ServiceController(serviceName)
  End Function

#End Region

#Region " Registry "

  ''' <summary>
  ''' Opens the subkey read-only in the given registry view. Any failure keeps the empty-string
  ''' default; this includes a missing subkey, where OpenSubKey returns Nothing and GetValue then
  ''' throws. A key that exists but lacks the value gives Nothing through CStr.
  ''' </summary>
  Friend Function ReadRegistryValue(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal subKeyName As String, ByVal valueName As String) As String

    Dim value As String = String.Empty

    Try
      Using key As RegistryKey = RegistryKey.OpenBaseKey(hive, view).OpenSubKey(subKeyName, False)
        value = CStr(key.GetValue(valueName))
      End Using
    Catch ex As Exception
    End Try

    Return value

  End Function

  ''' <summary>
  ''' True only when the subkey opens; a missing key and any exception, such as denied access, both
  ''' give False.
  ''' </summary>
  Friend Function RegistryKeyExists(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal subKeyName As String) As Boolean

    Dim exists As Boolean = False

    Try
      Using key As RegistryKey = RegistryKey.OpenBaseKey(hive, view).OpenSubKey(subKeyName)
        If key IsNot Nothing Then
          exists = True
        End If
      End Using
    Catch ex As Exception
    End Try

    Return exists

  End Function

#End Region

#Region " Numbers "

  ''' <summary>
  ''' Random.Next excludes its upper bound, so one is added to make maxValue inclusive:
  ''' NextRandom(1, 6) calls Next(1, 7) and returns 1 to 6.
  ''' </summary>
  Friend Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer

    If _random Is Nothing Then
      _random = New Random()
    End If

    Return _random.Next(minValue, maxValue + 1)

  End Function

  ''' <summary>
  ''' Cuts off digits beyond places, moving toward zero rather than rounding. For 3.14159 with
  ''' places 2, factor is 100, 3.14159 Mod 0.01 is 0.00159, and the result is 3.14. -3.14159 is made
  ''' positive, cut the same way and negated to -3.14.
  ''' </summary>
  Public Function TruncateDecimal(ByVal value As Decimal, ByVal places As Integer) As Decimal

    Dim isNegative As Boolean = value < 0

    If isNegative Then
      value = Math.Abs(value)
    End If

    Dim result As Decimal
    Dim factor As Decimal = CDec(Math.Pow(10, places))

    result = value - (value Mod (1D / factor))

    If isNegative Then
      result = -result
    End If

    Return result

  End Function

#End Region

#Region " Reflection "

  ''' <summary>
  ''' target must not be Nothing, because GetType runs outside the Try. The first lookup sees only
  ''' properties declared on the runtime type itself, so these win over inherited properties of the
  ''' same name, and inherited public ones are searched only when none is declared. A lookup
  ''' exception, such as an ambiguous match, is logged with code 18111 and Nothing is returned.
  ''' </summary>
  Friend Function FindProperty(ByVal target As Object, ByVal propertyName As String) As PropertyInfo

    Dim info As PropertyInfo = Nothing
    Dim targetType As Type = target.GetType()

    Try
      info = targetType.GetProperty(propertyName, BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public)
      If info Is Nothing Then
        info = targetType.GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
      End If
    Catch ex As Exception
      ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.[Error], ResourceStrings.GetString(-96063684) & propertyName & ResourceStrings.GetString(-96023416) & targetType.Name, 18111, 0, 0)
    End Try

    Return info

  End Function

#End Region

#Region " Timers "

  Friend Partial Class TimerBase
    Implements IDisposable

    Protected ReadOnly _callback As Action
    Protected _dueTime As Integer
    Protected ReadOnly _name As String
    Protected _ticks As Long
    Protected _timer As System.Threading.Timer
    ''' <summary>
    ''' Typed Object rather than Boolean and initialised to True.
    ''' </summary>
    Protected _isStarted As Object = True

    ''' <summary>
    ''' Stores the callback, name and due time, then calls Restart(0). Each derived constructor
    ''' calls Restart(0) again after setting its own fields, so a ConditionalTimer runs it three
    ''' times, and during the earlier calls fields such as _interval and _condition are still unset.
    ''' </summary>
    Friend Sub New(ByVal callback As Action, ByVal name As String, ByVal dueTime As Integer)
      _callback = callback
      _name = name
      _dueTime = dueTime
      Restart(0)
    End Sub

    ''' <summary>
    ''' Calls the Boolean Dispose overload with True, then SuppressFinalize so the runtime skips
    ''' finalization of this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

  End Class

  Friend Class IntervalTimer
    Inherits TimerBase

    Protected ReadOnly _interval As Integer

    ''' <summary>
    ''' Passes dueTime to the base, then sets _interval before restarting, so this restart sees the
    ''' interval.
    ''' </summary>
    Friend Sub New(ByVal callback As Action, ByVal name As String, ByVal dueTime As Integer, ByVal interval As Integer)
      MyBase.New(callback, name, dueTime)
      _interval = interval
      Restart(0)
    End Sub

  End Class

  Friend NotInheritable Class ConditionalTimer
    Inherits IntervalTimer

    Private ReadOnly _whenTrue As Action
    Private ReadOnly _whenFalse As Action
    Private ReadOnly _condition As Func(Of Boolean)

    ''' <summary>
    ''' The base receives Nothing as its callback; condition and the two actions are stored here
    ''' instead, and the final Restart(0) runs after they are set.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal dueTime As Integer, ByVal interval As Integer, ByVal condition As Func(Of Boolean), ByVal whenTrue As Action, ByVal whenFalse As Action)
      MyBase.New(Nothing, name, dueTime, interval)
      _condition = condition
      _whenTrue = whenTrue
      _whenFalse = whenFalse
      Restart(0)
    End Sub

  End Class

#End Region

End Module
