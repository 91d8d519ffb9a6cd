' Holds three unrelated pieces. The first is a TCP echo server that returns each chunk it receives
' as upper-case ASCII. The second is a module with a wrapper that passes an IndexHolder on to
' BackgroundServiceHolders.HoldThread. The third is BufferedFileWriter, which double-buffers file
' output: callers append to a MemoryStream through WriteData, and a background thread drains it
' into the FileStream, coordinated by three ManualResetEvents. Callers construct the writer, call
' WriteData repeatedly and then call Finish once, which waits until the thread has written the
' remainder and closed the file.
Imports System.Runtime.InteropServices

Friend NotInheritable Class EchoServer
    Public Shared Sub Serve()

        Dim listener As System.Net.Sockets.TcpListener = Nothing

        Try

            ' The listener binds to one fixed local address on port 13000, so Start fails with a
            ' SocketException if this machine does not own that address.
            Dim ipAddress As System.Net.IPAddress = System.Net.IPAddress.Parse("10.6.24.178")
            listener = New System.Net.Sockets.TcpListener(ipAddress, 13000)
            listener.Start()


            'Enter the listening loop.
            Dim bytes(1024) As Byte
            Dim data As String = Nothing
            Do

                Console.Write("Waiting for connection on port 13000" & vbCrLf)

                'Perform a blocking call to accept requests.
                'You could also user server.AcceptSocket() here.
                Dim client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                Console.WriteLine("Client connected")
                data = Nothing
                'Get a stream object for reading and writing
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream()

                Dim i As Integer

                'Loop to receive all the data sent by the client.


                Try
                    i = stream.Read(bytes, 0, bytes.Length)
                    ' Read returns 0 only when the client has closed its side, which ends this
                    ' client's session.
                    Do While (i <> 0)

                        Dim msg() As Byte

                        'Translate data bytes to a ASCII string.
                        data = System.Text.Encoding.ASCII.GetString(bytes, 0, i)
                        Console.WriteLine("Received: {0}", data)

                        'Process the data sent by the client.
                        data = data.ToUpper()

                        msg = System.Text.Encoding.ASCII.GetBytes(data)

                        'Send back a response.
                        stream.Write(msg, 0, msg.Length)
                        Console.WriteLine("Sent: {0}", data)

                        i = stream.Read(bytes, 0, bytes.Length)
                    Loop
                Catch ex As System.IO.IOException
                    Console.WriteLine("IOException: {0}", ex.Message)
                End Try

                client.Close()

            Loop

        Catch ex As System.Net.Sockets.SocketException

            ' Only a SocketException leaves the endless accept loop, after which the Finally stops
            ' the listener and the method waits for console input.
            Console.WriteLine("SocketException: {0}", ex)

        Finally

            listener.Stop()
        End Try

        Console.WriteLine(Microsoft.VisualBasic.ChrW(13) & Microsoft.VisualBasic.ChrW(10) & "Hit enter to continue...")
        Console.Read()

    End Sub


End Class

Friend Module StringList

    Private FileExtensions As New List(Of String) From
        {".png", ".gif", ".css", ".js", ".jpg", ".jpeg", ".ico", ".lic", ".bmp", ".ttf", ".woff", ".pdf",
            ".htm", ".webp", ".iconset", ".txt"}


    Friend NotInheritable Class ServiceWrapper

        Private _context As IndexHolder

        Friend Sub New(caller As ZenneRo.BackgroundServiceManagement.BackgroundService, context As IndexHolder)
            _context = context
        End Sub

        ''' <summary>
        ''' The caller passed to the constructor is not stored; only the context reaches HoldThread.
        ''' </summary>
        Friend Sub Run()
            BackgroundServiceHolders.HoldThread(_context)
        End Sub

    End Class

End Module

Public NotInheritable Class BufferedFileWriter


    Private _fileStream As IO.FileStream
    Private _memoryBuffer As IO.MemoryStream
    Private maxBuffer As Integer
    Private _isOpened As Boolean
    Private _keepWriting As Boolean

    Private _threadCanReadEvent As Threading.ManualResetEvent
    Private _bufferCanWriteEvent As Threading.ManualResetEvent
    Private _threadDoneEvent As Threading.ManualResetEvent

    Private _bytesWritten As Long
    Private _stopwatch As Stopwatch
    Private _closeError As Exception

    Public Sub New(filename As String,
                 Optional writeThrough As Boolean = False,
                 Optional cacheSize As Integer = (1024 * 1024),
                 Optional fileSize As Long = 0)

        ' The capacity doubles as the flush threshold in WriteData and as the size of the writer
        ' thread's copy array.
        maxBuffer = cacheSize
        Dim options As IO.FileOptions = System.IO.FileOptions.SequentialScan
        If writeThrough = True Then options = System.IO.FileOptions.WriteThrough Or System.IO.FileOptions.SequentialScan

        _threadCanReadEvent = New System.Threading.ManualResetEvent(False)
        _bufferCanWriteEvent = New System.Threading.ManualResetEvent(False)
        _threadDoneEvent = New System.Threading.ManualResetEvent(False)

        ' The write event starts reset, so the writer thread blocks until the first full buffer or
        ' Finish signals it.
        _threadCanReadEvent.Set()
        _bufferCanWriteEvent.Reset()
        _threadDoneEvent.Reset()

        ' FileMode.Create replaces any existing file, and FileShare.None keeps other handles out
        ' until the thread closes it; the internal buffer is one system page.
        _fileStream = New IO.FileStream(filename, System.IO.FileMode.Create,
                               System.IO.FileAccess.Write, System.IO.FileShare.None,
                               GetFileBufferSize(), options)

        ' When the final size is known, preallocating the file with SetLength avoids growing it
        ' write by write.
        If fileSize > 0 Then _fileStream.SetLength(fileSize)

        _bytesWritten = 0

        _memoryBuffer = New IO.MemoryStream(maxBuffer)
        _isOpened = True
        _keepWriting = True

        _stopwatch = New Stopwatch


        ' A background thread does not keep the process alive; lowest priority lets the producer
        ' run ahead while disk writes proceed.
        Dim writerThread As New System.Threading.Thread(AddressOf BufferedWriter)
        writerThread.Priority = Threading.ThreadPriority.Lowest
        writerThread.IsBackground = True
        writerThread.Name = "contCopy"
        writerThread.Start()


    End Sub

    ''' <summary>
    ''' Counts bytes handed to the FileStream by the writer thread, not bytes accepted by WriteData.
    ''' </summary>
    Public Function GetBytesWritten() As Long

        Return _bytesWritten

    End Function


    Public Function IsOpen() As Boolean
        Return _isOpened
    End Function


    ''' <summary>
    ''' Clearing _keepWriting before signalling makes the thread's loop run one final pass and then
    ''' exit. Setting the read event afterwards releases any WriteData call still waiting, which
    ''' then sees _isOpened False and returns False.
    ''' </summary>
    Public Sub Finish()

        _keepWriting = False

        _bufferCanWriteEvent.Set()  ' start one last write

        _threadDoneEvent.WaitOne()  ' all done

        _threadCanReadEvent.Set()  ' make sure nobody waiting

        If _closeError IsNot Nothing Then
            Throw New IO.IOException("Closing the file failed.", _closeError)
        End If

    End Sub

    ''' <summary>
    ''' The stopwatch runs from thread start to after the final write; if reading it throws, 0 is
    ''' returned.
    ''' </summary>
    Public Function GetElapsedMilliseconds() As Long
        Dim elapsed As Long
        Try
            elapsed = _stopwatch.ElapsedMilliseconds
        Catch
            elapsed = 0
        End Try

        Return elapsed

    End Function

    Public Shared Function GetFileBufferSize() As Integer
        Return Native.GetPageSize()
    End Function

    Public Function WriteData(data As Byte(), dLen As Integer) As Boolean

        ' source data and # bytes to copy

        If _isOpened = False Then Return False

        If dLen < 1 Then Return False

        ' A single chunk larger than the whole buffer could never fit, even after a flush.
        If dLen > _memoryBuffer.Capacity Then Throw New Exception("Improper use of stream.. CApacity of memory is less than data")

        ' append to file data stream or file
        If _memoryBuffer.Length + dLen > _memoryBuffer.Capacity Then
            ' buffer is full
            If _memoryBuffer.Length > 0 Then


                ' Resetting before signalling the thread makes the WaitOne below block until the
                ' thread has copied and emptied the buffer. For example, with the default
                ' 1,048,576-byte capacity, 1,000,000 buffered bytes plus a 100,000-byte chunk
                ' exceed it, so the buffer is flushed first and the chunk starts the emptied
                ' buffer.
                _threadCanReadEvent.Reset()

                _bufferCanWriteEvent.Set() ' let them write it - blocks

                _threadCanReadEvent.WaitOne() ' wait for them to get done copying

                If _isOpened = False Then
                    ' stream is done - maybe canceled
                    Return False
                End If
                _memoryBuffer.Write(data, 0, dLen)

            End If
        Else
            ' add to buffer
            _memoryBuffer.Write(data, 0, dLen)
        End If

        Return True

    End Function


    Private Sub BufferedWriter()
        Dim bytesRead As Integer = 0
        ' Upper bound maxBuffer gives one element more than the buffer capacity, so any buffered
        ' length fits.
        Dim bytes() As Byte = New Byte((maxBuffer)) {}

        ' start stopwatch
        _stopwatch.Stop()
        _stopwatch.Reset()
        _stopwatch.Start()

        Do
            ' write first,, but still need to write last before exiting

            _bufferCanWriteEvent.WaitOne()
            ' Manual-reset events stay set, so resetting here makes the next pass wait for a new
            ' signal.
            _bufferCanWriteEvent.Reset()


            ' get length of memory stream
            bytesRead = CInt(_memoryBuffer.Length)

            ' GetBuffer exposes the stream's underlying array, and SetLength(0) empties the stream
            ' for reuse.
            Buffer.BlockCopy(_memoryBuffer.GetBuffer, 0, bytes, 0, bytesRead)
            _memoryBuffer.SetLength(0)


            ' Releasing the producer before the disk write lets it refill the memory buffer while
            ' this copy is written to the file.
            _threadCanReadEvent.Set()  ' now let other guy get to work not blocked.


            _fileStream.Write(bytes, 0, bytesRead)

            _bytesWritten += bytesRead

        Loop While _keepWriting = True

        ' Any bytes still left in the memory stream after the loop exits are written here.
        If _memoryBuffer.Length > 0 Then
            ' one last write
            bytesRead = CInt(_memoryBuffer.Length)

            Buffer.BlockCopy(_memoryBuffer.GetBuffer, 0, bytes, 0, bytesRead)

            _fileStream.Write(bytes, 0, bytesRead)

            _bytesWritten += bytesRead

        End If

        ' WriteData refuses data from this point on.
        _isOpened = False

        _stopwatch.Stop()

        ' close file and clean up
        Try
            _fileStream.Close()
            _fileStream.Dispose()
        Catch ex As Exception
            ' A close failure is stored here and rethrown by Finish on the caller's thread.
            _closeError = ex
        End Try

        ' Finish returns once this is set, which is after the file has been closed.
        _threadDoneEvent.Set()

        _memoryBuffer.Close()
        _memoryBuffer.Dispose()

        _memoryBuffer = Nothing
        bytes = Nothing
        _fileStream = Nothing

        ' Passing True forces a full collection before returning; the returned count is ignored.
        GC.GetTotalMemory(True)

    End Sub

    Partial Public NotInheritable Class Native

        ''' <summary>
        ''' The system page size, the unit the unbuffered writes are aligned to.
        ''' </summary>
        Friend Shared Function GetPageSize() As Integer
            ' GetSystemInfo fills the structure through the ByRef argument; only the page size is
            ' read from it.
            Dim info As New SystemInfoNative.SystemInfo
            SystemInfoNative.GetSystemInfo(info)
            Return CInt(info._pageSize)
        End Function

        Friend NotInheritable Class SystemInfoNative

            <DllImport("kernel32.dll", EntryPoint:="GetSystemInfo")>
            Public Shared Sub GetSystemInfo(<MarshalAs(UnmanagedType.Struct)> ByRef info As SystemInfo)
            End Sub

            ''' <summary>
            ''' Field order and types follow the Win32 SYSTEM_INFO layout, which sequential
            ''' marshalling depends on.
            ''' </summary>
            Public Structure SystemInfo
                Friend _oemId As OemIdUnion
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

            ''' <summary>
            ''' The first 32-bit field is a union: the whole value overlaps the processor
            ''' architecture in its low 16 bits and a reserved word at offset 2.
            ''' </summary>
            <StructLayout(LayoutKind.Explicit)>
            Public Structure OemIdUnion
                <FieldOffset(0)>
                Friend _oemIdValue As UInteger
                <FieldOffset(0)>
                Friend _processorArchitecture As UShort
                <FieldOffset(2)>
                Friend _reserved As UShort
            End Structure

        End Class

    End Class


End Class
