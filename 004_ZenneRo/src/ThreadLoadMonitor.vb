Imports System.Runtime.InteropServices

' Monitors the CPU usage of one thread of the current process. Once the thread is found among
' the process's threads, its processor time is sampled repeatedly and the mean of the last five
' samples gives the CPU usage.
Public NotInheritable Class ThreadLoadMonitor
    Private NotInheritable Class NativeMethods
        <DllImport("kernel32.dll")> _
        Public Shared Function GetCurrentThreadId() As Integer
        End Function
    End Class

    ' Thread that's being monitored
    Private monitored_thread_id As Integer

    Private is_loop_good As Boolean = False
    Private current_thread As System.Threading.Thread

    ' CPU usage - values are only valid while monitoring runs
    Private display_cpu_usage_0_100 As Double
    Private display_cpu_usage_fraction As Double

    ' Monitors the thread that creates this instance
    Public Sub New()
        monitored_thread_id = NativeMethods.GetCurrentThreadId()
    End Sub

    Public Sub New(ByVal threadId As Short)
        monitored_thread_id = threadId
    End Sub

    ''' <summary>
    ''' Native OS thread ID, which is what ProcessThread.Id holds; ManagedThreadId would never match
    ''' it.
    ''' </summary>
    Private Function GetCurrentThreadId() As Integer
        Dim CurrentThreadId As Integer
        CurrentThreadId = NativeMethods.GetCurrentThreadId()
        Return CurrentThreadId
    End Function

    ''' <summary>
    ''' Returns the calling thread's ID, not the monitored one.
    ''' </summary>
    Public Function GetThreadId() As Integer
        Return GetCurrentThreadId()
    End Function

    ''' <summary>
    ''' Read only when monitoring starts, so a change during a run has no effect.
    ''' </summary>
    Public Sub SetThreadId(ByVal monitor_thread_id As Integer)
        monitored_thread_id = monitor_thread_id
    End Sub

    Public Function IsRunning() As Boolean
        Return is_loop_good
    End Function

    ''' <summary>
    ''' Rounds the capped average to the nearest whole number, before the division by cores.
    ''' </summary>
    Public Function GetCpuPercent() As Short
        GetCpuPercent = CType(display_cpu_usage_fraction, Short)
    End Function

    Public Function GetScaledLoad() As Short
        GetScaledLoad = CType(display_cpu_usage_0_100, Short)
    End Function

    ' disable monitoring process
    Public Sub [Stop]()
        ' The loop sees this only after its current 200 ms sleep, and the thread isn't joined.
        is_loop_good = False
    End Sub

    ' Runs the monitoring on its own thread
    Public Sub Start()
        current_thread = New System.Threading.Thread(AddressOf EnableMonitoring)
        current_thread.IsBackground = True
        current_thread.Start()
    End Sub

    Private Sub EnableMonitoring()
        Dim accumulated_cpu_fractions(0 To 4) As Double
        Dim cpu_cores As Short
        Dim all_threads As System.Diagnostics.ProcessThreadCollection
        Dim loop_number As Integer
        Dim t1, t2 As Double
        Dim cpu_cores_fraction As Double
        Dim this_cpu_fraction As Double
        Dim array_access As Short
        Dim monitored_thread_arr_position As Integer = -1

        ' The core count comes from an environment variable and divides the displayed usage.
        cpu_cores = Convert.ToInt16(Environment.GetEnvironmentVariable(StringTable.GetString(-54296438)))
        all_threads = System.Diagnostics.Process.GetCurrentProcess().Threads

        ' search by loop and use array position when found
        For loop_number = 0 To all_threads.Count - 1
            ' Only the index is kept, and samples are read through this same snapshot collection.
            If all_threads.Item(loop_number).Id = monitored_thread_id Then
                monitored_thread_arr_position = loop_number
            End If
        Next

        ' If the thread isn't found, no sampling runs and IsRunning stays False.
        If monitored_thread_arr_position >= 0 Then
            is_loop_good = True
            loop_number = 0

            Try
                ' Milliseconds used in a 200 ms window, halved, give a percent: 100 ms busy reads
                ' 50.
                cpu_cores_fraction = 2.0

                ' Sample the thread until Stop is called
                Do While is_loop_good = True
                    'Start
                    t1 = all_threads(monitored_thread_arr_position).TotalProcessorTime.TotalMilliseconds

                    System.Threading.Thread.Sleep(200)

                    'End and CPU time for the fraction.
                    t2 = all_threads(monitored_thread_arr_position).TotalProcessorTime.TotalMilliseconds - t1

                    this_cpu_fraction = t2 / cpu_cores_fraction

                    'Loop counter for the array of 5 elements.
                    accumulated_cpu_fractions(loop_number) = this_cpu_fraction
                    ' This is a five-slot ring whose unfilled slots stay zero, so a first sample
                    ' of 50 averages 10.
                    loop_number = loop_number + 1

                    Dim average_cpu As Double = 0.0

                    'Obtaining average for the previous five checks.
                    For array_access = 0 To 4
                        average_cpu = average_cpu + accumulated_cpu_fractions(array_access)
                    Next

                    average_cpu = average_cpu / 5

                    'Average is capped at 100.
                    display_cpu_usage_fraction = average_cpu

                    If display_cpu_usage_fraction > 100 Then
                        display_cpu_usage_fraction = 100
                    End If

                    'Statement that makes the current cpu usage available.
                    display_cpu_usage_0_100 = display_cpu_usage_fraction / cpu_cores

                    ' wrap around after the last element
                    If loop_number = 5 Then loop_number = 0
                Loop
            Catch ex As Exception
                is_loop_good = False
            End Try
        End If
    End Sub
End Class
