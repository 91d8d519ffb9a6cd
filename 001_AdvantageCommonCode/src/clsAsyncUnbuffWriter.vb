Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class clsAsyncUnbuffWriter
    'private members
    Private fs As FileStream
    Private buff As MemoryStream
    Private buffSize As Integer
    Private running As Boolean
    Private isWriterOpen As Boolean
    Private hasDataEvent As ManualResetEvent
    Private wantsDataEvent As ManualResetEvent
    Private flusherStopped As ManualResetEvent
    Private totalBytesWritten As Long
    Private FlushTimer As Stopwatch
    Private closeError As Exception

    'public functions
    ''' <summary>
    ''' Create a class that will asynchronously write data to disk without using any system memory.
    ''' Data is buffered internally to a capcity and then at that point if a further write is performed
    ''' then this will block until the internal buffer has been flushed to the drive (asynchronously)
    ''' The MAX buffer size is 128MB (134217728). Buffering a file is of benefit to performance as it means the
    ''' file system driver can schedule disk traffic better. Performance can be increased by setting the unbuffered
    ''' param to false but this means the file conents are held within system RAM which can take a significant amount of 
    ''' resources (nearly 2x the size of the buffer size) these are released as soon as the terminate method is called.
    ''' </summary>
    ''' <param name="dest">string [Required] The file to write</param>
    ''' <param name="unbuffered" default="false">bool [Optional] Should the file be unbuffered</param>
    ''' <param name="_bufferSize" default="1048576">int [Optional] Used to override the internal buffer size (1MB default)</param>
    ''' <param name="setLength" default="0">long [Optional] Used to set the size of the file to create (can speed up writing).</param>
    Public Sub New(ByVal dest As String, Optional ByVal unbuffered As Boolean = False, Optional ByVal _bufferSize As Int32 = 1024 * 1024, Optional ByVal setLength As Int64 = 0)
        buffSize = _bufferSize
        Dim opts As System.IO.FileOptions = FileOptions.SequentialScan
        If unbuffered Then
            opts = FileOptions.WriteThrough Or FileOptions.SequentialScan
        End If
        hasDataEvent = New ManualResetEvent(False)
        wantsDataEvent = New ManualResetEvent(False)
        flusherStopped = New ManualResetEvent(False)
        hasDataEvent.Set()
        wantsDataEvent.Reset()
        flusherStopped.Reset()
        fs = New FileStream(dest, FileMode.Create, FileAccess.Write, FileShare.None, GetPageSize, opts)
        If (setLength > 0) Then
            fs.SetLength(setLength)
        End If
        totalBytesWritten = 0
        buff = New MemoryStream(buffSize)
        running = True
        isWriterOpen = True
        FlushTimer = New Stopwatch
        Dim writerThread As New Thread(AddressOf sysStreamWriter)
        writerThread.Priority = ThreadPriority.Lowest
        writerThread.IsBackground = True
        writerThread.Name = "clsAsyncUnbuffWriter.Flusher"
        writerThread.Start()
    End Sub

    Public Function GetTotalBytesWritten() As Long
        Return totalBytesWritten
    End Function

    Public Function IsRunning() As Boolean
        Return running
    End Function

    Public Sub Close()
        isWriterOpen = False
        wantsDataEvent.Set()
        flusherStopped.WaitOne()
        hasDataEvent.Set()
        If closeError IsNot Nothing Then
            Throw New IOException("The file could not be closed.", closeError)
        End If
    End Sub

    Public Function GetActiveMiliseconds() As Int64
        Dim s As Int64
        Try
            s = FlushTimer.ElapsedMilliseconds
        Catch
            s = 0
        End Try
        Return s
    End Function

    Public Shared Function GetPageSize() As Int32
        Return clsSystemInfo.GetPageSize()
    End Function

    Public Function Write(ByVal someBytes() As Byte, ByVal numToWrite As Int32) As Boolean
        If Not (running) Then
            Return False
        End If
        If numToWrite < 1 Then
            Return False
        End If
        If numToWrite > buff.Capacity Then
            Throw New Exception("The data to write is larger than the internal buffer.")
        End If
        If (buff.Length + numToWrite) > buff.Capacity Then
            If buff.Length > 0 Then
                hasDataEvent.Reset()
                wantsDataEvent.Set()
                hasDataEvent.WaitOne()
                If Not (running) Then
                    Return False
                Else
                    buff.Write(someBytes, 0, numToWrite)
                End If
            End If
        Else
            buff.Write(someBytes, 0, numToWrite)
        End If
        Return True
    End Function

    'private functions
    Private Sub sysStreamWriter()
        Dim bytesReady As Int32 = 0
        Dim localBuff(0 To buffSize) As Byte
        FlushTimer.Stop()
        FlushTimer.Reset()
        FlushTimer.Start()
        Do
            'wait for the signal to say the data is ready to be written
            wantsDataEvent.WaitOne()
            wantsDataEvent.Reset()

            'get the number of bytes that the user requested to go out to disk
            bytesReady = buff.Length

            'copy everything out of the buffer into the local array
            Buffer.BlockCopy(buff.GetBuffer, 0, localBuff, 0, bytesReady)

            'empty the user buffer
            buff.SetLength(0)

            'signal that the user can now write up to the MAX size (empty) to the class without it blocking
            hasDataEvent.Set()

            'Perform the write to disk here
            fs.Write(localBuff, 0, bytesReady)

            'Update the total bytes written (approx during write but must be after write so we can get accurate totals online)
            totalBytesWritten += bytesReady
        Loop Until Not (isWriterOpen)

        'ensure we write any final bytes to disk before stopping
        If buff.Length > 0 Then
            bytesReady = buff.Length
            Buffer.BlockCopy(buff.GetBuffer, 0, localBuff, 0, bytesReady)
            fs.Write(localBuff, 0, bytesReady)
            totalBytesWritten += bytesReady
        End If

        'resources shutdown
        running = False
        FlushTimer.Stop()

        'ensure filestream has a chance to close the file
        Try
            fs.Close()
            fs.Dispose()
        Catch ex As Exception
            closeError = ex
        End Try

        'signal from the close function that the class has completed it's indpendent flushing of data
        flusherStopped.Set()

        'destroy internal resources here
        buff.Close()
        buff.Dispose()
        buff = Nothing
        localBuff = Nothing
        fs = Nothing
        GC.GetTotalMemory(True)
        'thread will gracefully stop once the code reaches here!
    End Sub

    'structs
    Public Class clsSystemInfo
        'Win32 code based upon: http://msdn.microsoft.com/en-US/library/windows/desktop/ms724958(v=vs.85).aspx#
        Public Shared Function GetPageSize() As Int32
            Dim i As New NativeMethods.SystemInfo
            NativeMethods.GetSystemInfo(i)
            Return i._pageSize
        End Function

        Friend NotInheritable Class NativeMethods
            <DllImport("kernel32.dll", EntryPoint:="GetSystemInfo")>
            Public Shared Sub GetSystemInfo(<MarshalAs(UnmanagedType.Struct)> ByRef sysinfo As SystemInfo)
            End Sub

            Public Structure SystemInfo
                Friend _platformUnion As OemIdUnion
                Public _pageSize As UInteger
                Public _minimumApplicationAddress As IntPtr
                Public _maximumApplicationAddress As IntPtr
                Public _activeProcessorMask As IntPtr
                Public _numberOfProcessors As UInteger
                Public _processorType As UInteger
                Public _allocationGranularity As UInteger
                Public _processorLevel As UShort
                Public _processorRevision As UShort
            End Structure

            <StructLayout(LayoutKind.Explicit)> Public Structure OemIdUnion
                <FieldOffset(0)> Friend _oemIdValue As UInteger
                <FieldOffset(0)> Friend _processorArchitecture As UShort
                <FieldOffset(2)> Friend _reserved As UShort
            End Structure
        End Class
    End Class

End Class
