' Collects shared helpers for the rest of the program: validation that appends messages to a
' caller's error list, UTF-8 and code page 1252 text conversion, directory creation that turns IO
' and access errors into RecoverableException, COM release and garbage collection, Windows service
' stop and start with polling, registry reads, random numbers, decimal truncation and reflection
' lookup. The only module-level state is the lazily created Random. The nested timer classes wrap
' System.Threading.Timer, and each class's constructor restarts the timer that its base
' constructor has already started.
Imports System.ServiceProcess
Imports System.Text
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module SystemHelpers

    ''' <summary>
    ''' Created on the first NextRandom call and reused afterwards, so successive calls draw from
    ''' one sequence.
    ''' </summary>
    Private _random As Random = Nothing

#Region "Validation"

    ''' <summary>
    ''' Only Nothing or an empty string is flagged; a value made only of whitespace passes. The list
    ''' must be non-null because the method calls Add on it.
    ''' </summary>
    Friend Sub RequireNonEmpty(ByVal value As String, ByVal fieldName As String, ByRef errors As List(Of String))
        If (value Is Nothing OrElse value.Equals(String.Empty)) Then
            errors.Add(fieldName & StringTable.GetString(-54102257))
        End If
    End Sub

    ''' <summary>
    ''' Uses the same message as RequireNonEmpty. Zero passes, and NaN also passes because NaN &lt;
    ''' 0 is False.
    ''' </summary>
    Friend Sub RequireNonNegative(ByVal value As Double, ByVal fieldName As String, ByRef errors As List(Of String))
        If (value < 0) Then
            errors.Add(fieldName & StringTable.GetString(-54102257))
        End If
    End Sub
#End Region

#Region "Conversion"

    Friend Function DecodeUtf8(ByVal bytes As Byte()) As String

        ' A default UTF8Encoding replaces invalid byte sequences instead of throwing.
        Dim encoding As UTF8Encoding = New UTF8Encoding

        ' return the string from the byte block
        Return encoding.GetString(bytes)

    End Function

    Friend Function DecodeWindows1252(ByVal bytes As Byte()) As String

        Dim encoding As Encoding = Encoding.GetEncoding(1252)

        ' return the string from the byte block
        Return encoding.GetString(bytes)

    End Function

    ''' <summary>
    ''' GetBytes never writes a byte order mark, so the output is just the encoded characters.
    ''' </summary>
    Friend Function EncodeUtf8(ByVal value As String) As Byte()

        Dim encoding As UTF8Encoding = New UTF8Encoding

        ' return a block of bytes
        Dim bytes As Byte() = encoding.GetBytes(value)

        Return bytes

    End Function

#End Region

#Region "Path/Dir/File Handling"

    ''' <summary>
    ''' Any other exception, such as ArgumentException for a malformed path, propagates unchanged.
    ''' CreateDirectory also creates missing parent folders.
    ''' </summary>
    Friend Sub EnsureDirectory(ByVal path As String)

        Try

            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If

        Catch ioEx As IO.IOException

            ' The message puts the path between two fixed strings, and only the trailing string
            ' differs between the IO case and the access case.
            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54102160) & path & StringTable.GetString(-54432998))

        Catch accessEx As UnauthorizedAccessException

            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54102160) & path & StringTable.GetString(-54432957))

        End Try

    End Sub

#End Region

#Region "FriendlyName"

    Friend Function BuildTimestampLabel() As String
        ' Uses local time and the current culture, formatted with a stored format string.
        Return StringTable.GetString(-54392279) & Now.ToString(StringTable.GetString(-54297614)) & StringTable.GetString(-54436310)
    End Function

#End Region

#Region "Suffix Label"

    ''' <summary>
    ''' Compares the end of the number's decimal text against each suffix in turn, and the first
    ''' match wins. The order therefore matters when one suffix is also the ending of another. The
    ''' fallback returns the same label as the first three branches.
    ''' </summary>
    Friend Function MapSuffixToLabel(ByVal number As Integer) As String
        If number.ToString().EndsWith(StringTable.GetString(-54102191)) Then
            Return StringTable.GetString(-54102200)
        ElseIf number.ToString().EndsWith(StringTable.GetString(-54102205)) Then
            Return StringTable.GetString(-54102200)
        ElseIf number.ToString().EndsWith(StringTable.GetString(-54102086)) Then
            Return StringTable.GetString(-54102200)
        ElseIf number.ToString().EndsWith(StringTable.GetString(-54309504)) Then
            Return StringTable.GetString(-54102091)
        ElseIf number.ToString().EndsWith(StringTable.GetString(-54384831)) Then
            Return StringTable.GetString(-54102100)
        ElseIf number.ToString().EndsWith(StringTable.GetString(-54053371)) Then
            Return StringTable.GetString(-54102105)
        Else
            ' unknown
            Return StringTable.GetString(-54102200)
        End If
    End Function

#End Region

#Region "ObjectReleaseCom"

    ''' <summary>
    ''' ReleaseComObject returns the remaining reference count, so the loop repeats until the count
    ''' reaches 0. The ByRef variable is set to Nothing on both success and failure, and any
    ''' exception, for example from passing a non-COM object, is swallowed. GC.Collect in Finally
    ''' runs on every call, even when the input is Nothing.
    ''' </summary>
    Friend Sub ReleaseComObject(ByRef comObject As Object)
        Try
            If Not comObject Is Nothing Then
                Dim remaining As Integer = 0

                Do
                    remaining = Marshal.ReleaseComObject(comObject)
                Loop While remaining > 0
            End If

            comObject = Nothing

        Catch
            comObject = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    Friend Sub CollectGarbage()
        Try

            ' Finalizers run first, so objects they release can be reclaimed by the Collect that
            ' follows.
            GC.WaitForPendingFinalizers()
            GC.Collect()

        Catch
            ' ignored
        End Try
    End Sub

#End Region

#Region "Nothings"

    Friend Function ToStringOrEmpty(ByVal value As Object) As String
        Dim result As String

        If value Is Nothing Then
            result = String.Empty
        Else
            result = value.ToString()
        End If

        Return result
    End Function

#End Region

#Region "Removing ANSI/Invariant Control Chars from string"

    ''' <summary>
    ''' Returns Nothing for Nothing. Otherwise it keeps every non-control character plus the two
    ''' listed strings even when they are control characters; any other control character is
    ''' dropped.
    ''' </summary>
    Public Function StripControlCharacters(ByVal s As String) As String
        Dim result As String

        If s Is Nothing Then
            result = Nothing
        Else
            Dim builder As New StringBuilder()

            For Each c As Char In s.ToCharArray()
                If (Not Char.IsControl(c)) Or c.ToString() = StringTable.GetString(-54102114) Or c.ToString() = StringTable.GetString(-54354758) Then
                    builder.Append(c)
                End If
            Next

            result = builder.ToString()
        End If

        Return result
    End Function

#End Region

#Region "Service related"

    ''' <summary>
    ''' Starts the service only after it has reached Stopped, and returns whether it stopped. A
    ''' service that does not stop within the wait is left as it is.
    ''' </summary>
    Friend Function TryStartService(ByVal serviceName As String) As Boolean
        Using controller As ServiceController = GetServiceController(serviceName)

            Dim stopped As Boolean = CBool(WaitForServiceStop(controller))

            If stopped Then controller.Start()

            Return stopped
        End Using
    End Function

    ''' <summary>
    ''' WaitForServiceStop stops a running service that can stop, so this check changes the
    ''' service's state.
    ''' </summary>
    Friend Function IsServiceStopped(ByVal serviceName As String) As Boolean
        Using controller As ServiceController = GetServiceController(serviceName)
            Return CBool(WaitForServiceStop(controller))
        End Using
    End Function

    Friend Sub StartService(ByVal serviceName As String)
        Using controller As ServiceController = GetServiceController(serviceName)
            controller.Start()
        End Using
    End Sub

    ''' <summary>
    ''' Requests a stop only when the service is Running and CanStop; otherwise it just waits. The
    ''' boxed Boolean result is unboxed with CBool by callers.
    ''' </summary>
    Private Function WaitForServiceStop(ByVal controller As ServiceController) As Object

        If controller.Status = ServiceControllerStatus.Running And controller.CanStop Then
            controller.Stop()
        End If

        controller.Refresh()

        ' Wait up to 30 seconds for the service to exit
        Dim maxWaitSeconds As Decimal = 30
        Dim pollSeconds As Decimal = 0.2D
        Dim attempts As Integer = 0

        ' Polls every 0.2 s for at most 30 / 0.2 = 150 attempts, about 30 seconds plus the time
        ' Refresh takes. A paused service, or one that cannot stop, uses the full wait.
        Do While lcppStatusNotStopped(controller) And attempts < (maxWaitSeconds / pollSeconds)

            ' sleep
            System.Threading.Thread.Sleep(Convert.ToInt32(pollSeconds * 1000))
            attempts = attempts + 1

            controller.Refresh()

        Loop

        ' Only the status after the last Refresh decides the result, so a timeout returns False.
        If controller.Status <> ServiceControllerStatus.Stopped Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function lcppStatusNotStopped(ByVal controller As ServiceController) As Boolean
        Return Not (controller.Status = ServiceControllerStatus.Stopped)
    End Function

    Private Function GetServiceController(ByVal serviceName As String) As ServiceController
        ' return service
        Return New ServiceController(serviceName)
    End Function

    ''' <summary>
    ''' Get a value in the registry.
    ''' </summary>
    ''' <param name="hive">base key</param>
    ''' <param name="view">RegistryView.Registry32 or RegistryView.Registry64</param>
    ''' <param name="keyPath">sub key path</param>
    ''' <param name="valueName">name of value to get</param>
    ''' <returns>value in registry</returns>
    Friend Function ReadRegistryValue(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal keyPath As String, ByVal valueName As String) As String
        ' Stays empty when the key is missing, because OpenSubKey returns Nothing and GetValue
        ' then throws, which is caught. Any other failure is caught in the same way. A missing
        ' value under an existing key yields Nothing, because CStr(Nothing) is Nothing. The key is
        ' opened read-only.
        Dim retData As String = String.Empty
        ' get the data from a registry key
        Try
            Using rk As RegistryKey = RegistryKey.OpenBaseKey(hive, view).OpenSubKey(keyPath, False)

                retData = CStr(rk.GetValue(valueName))

            End Using
        Catch

        End Try

        Return retData
    End Function

    ''' <summary>
    '''  Determines if a registry key exists
    ''' </summary>
    ''' <param name="hive">base key</param>
    ''' <param name="view">RegistryView.Registry32 or RegistryView.Registry64</param>
    ''' <param name="keyPath">path to search</param>
    ''' <returns>true if exists, else false</returns>
    Friend Function RegistryKeyExists(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal keyPath As String) As Boolean

        Dim retBool As Boolean = False

        ' Any exception, such as a denied permission, also yields False.
        Try
            Using rk As RegistryKey = RegistryKey.OpenBaseKey(hive, view).OpenSubKey(keyPath)
                If Not rk Is Nothing Then
                    retBool = True
                End If
            End Using
        Catch

        End Try

        Return retBool

    End Function

#End Region

#Region "Random Number Generation"

    Friend Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer

        If _random Is Nothing Then
            _random = New Random
        End If

        ' The + 1 makes maxValue inclusive, so NextRandom(1, 6) returns 1 to 6. With maxValue =
        ' Integer.MaxValue the addition overflows and throws OverflowException.
        Return _random.Next(minValue, maxValue + 1)

    End Function

#End Region

#Region "DecimalToDigit"

    ''' <summary>
    ''' Truncates toward zero: -2.678 with 2 digits becomes 2.678, times 100 is 267.8, floored to
    ''' 267, divided by 100 is 2.67, and the sign restored gives -2.67. Taking the absolute value
    ''' first stops Floor from rounding negatives away from zero.
    ''' </summary>
    Public Function TruncateDecimal(ByVal value As Decimal, ByVal digits As Integer) As Decimal
        Dim isNegative As Boolean = value < 0

        If isNegative Then
            value = Math.Abs(value)
        End If

        Dim result As Decimal

        Dim factor As Decimal = CDec(Math.Pow(10, digits))
        result = Math.Floor(value * factor) / factor

        If isNegative Then
            result = -result
        End If

        Return result
    End Function

#End Region

#Region "ProperyInfo"

    Friend Function FindPropertyInfo(ByVal target As Object, ByVal propertyName As String) As PropertyInfo
        Dim result As PropertyInfo = Nothing

        ' A Nothing target throws here, before the Try block.
        Dim targetType As Type = target.GetType

        Try
            ' Looking at declared members first picks the derived property when a class hides a
            ' base property with the same name, a case in which a plain GetProperty throws
            ' AmbiguousMatchException. Inherited public properties are searched only when that
            ' lookup fails.
            result = targetType.GetProperty(propertyName, BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)

            If result Is Nothing Then
                result = targetType.GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance)
            End If

        Catch ex As Exception
            ' The failure is logged with event id 18111, and Nothing is returned.
            Call EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54354803) & propertyName & StringTable.GetString(-54102122) & targetType.Name, 18111, 0, 0)
        End Try

        Return result
    End Function

#End Region

#Region "ServiceTimer"

    Partial Friend Class RecurringTimerBase : Implements IDisposable
        Protected ReadOnly _callback As Action
        Protected _intervalMs As Integer
        Protected ReadOnly _timerName As String

        ''' <summary>
        ''' Counts ticks and is updated with Interlocked because ticks run on thread-pool threads.
        ''' </summary>
        Protected _elapsedTicks As Long
        Protected _timer As System.Threading.Timer
        ''' <summary>
        ''' Passed to the timer as its state, but OnTick does not read it.
        ''' </summary>
        Protected _state As Object = True

        Friend Sub New(ByVal callback As Action, ByVal timerName As String, ByVal intervalMs As Integer)
            _callback = callback
            _timerName = timerName
            _intervalMs = intervalMs

            ' A due time of 0 fires the first tick at once on a pool thread, possibly before a
            ' derived constructor has finished.
            Call RestartTimer(0)
        End Sub

        ''' <summary>
        ''' (Re)starts the timer: the first tick after dueTimeMs, then every interval.
        ''' </summary>
        Protected Sub RestartTimer(ByVal dueTimeMs As Integer)
            ' Disposing the old timer first keeps only one timer scheduling ticks, but a callback
            ' that is already running can still finish after Dispose.
            If _timer IsNot Nothing Then _timer.Dispose()
            _timer = New System.Threading.Timer(AddressOf OnTick, _state, dueTimeMs, _intervalMs)
        End Sub

        Private Sub OnTick(ByVal state As Object)
            ' The count is raised before the callback, so a tick is counted even if the callback
            ' throws.
            Threading.Interlocked.Increment(_elapsedTicks)
            If _callback IsNot Nothing Then _callback()
        End Sub

#Region "IDisposable"

        ''' <summary>
        ''' Only the timer is released. With disposing False nothing happens, because the class
        ''' declares no finalizer.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

    Friend Class DelayedTimerBase : Inherits RecurringTimerBase

        Protected ReadOnly _delayMs As Integer

        Friend Sub New(ByVal callback As Action, ByVal timerName As String, ByVal intervalMs As Integer, ByVal delayMs As Integer)
            MyBase.New(callback, timerName, intervalMs)

            Me._delayMs = delayMs
            ' The base constructor has already started a timer; this call disposes it and starts a
            ' new one, again with a due time of 0.
            Call RestartTimer(0)

        End Sub
    End Class

    Friend NotInheritable Class ConditionalTimer : Inherits DelayedTimerBase

        Private ReadOnly _action As Action
        Private ReadOnly _fallbackAction As Action
        Private ReadOnly _condition As Func(Of Boolean)

        Friend Sub New(ByVal timerName As String, ByVal intervalMs As Integer, ByVal delayMs As Integer, ByVal condition As Func(Of Boolean), ByVal action As Action, ByVal fallbackAction As Action)
            ' The base callback is Nothing, so each tick only increments _elapsedTicks.
            MyBase.New(Nothing, timerName, intervalMs, delayMs)

            Me._condition = condition
            Me._action = action
            Me._fallbackAction = fallbackAction

            ' Replaces the timer started by DelayedTimerBase, again with a due time of 0.
            Call RestartTimer(0)
        End Sub

    End Class

#End Region

End Module
