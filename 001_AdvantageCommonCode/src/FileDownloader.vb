Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Downloads a list of files from their URLs into LocalDirectory, raising ProgressChanged after
''' each file (when SupportsProgress) and Completed at the end. With runInBackground False, Start
''' returns only when the downloads are done; with True, they run on a worker thread.
''' </summary>
Public Class FileDownloader

    Public Class FileInfo
        Public Sub New(ByVal path As String)
            Me.Path = path
            Name = IO.Path.GetFileName(New Uri(path).LocalPath)
        End Sub

        Public Property Path As String
        Public Property Name As String
    End Class

    Private ReadOnly runInBackground As Boolean

    Public Sub New(ByVal runInBackground As Boolean)
        Me.runInBackground = runInBackground
    End Sub

    Public Property Files As New List(Of FileInfo)
    Public Property LocalDirectory As String
    Public Property SupportsProgress As Boolean

    Public Event ProgressChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Completed(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub Start()
        If runInBackground Then
            Dim worker As New Thread(AddressOf Download) With {.IsBackground = True}
            worker.Start()
        Else
            Download()
        End If
    End Sub

    Private Sub Download()
        Using client As New WebClient()
            For Each file As FileInfo In Files
                client.DownloadFile(file.Path, IO.Path.Combine(LocalDirectory, file.Name))
                If SupportsProgress Then RaiseEvent ProgressChanged(Me, EventArgs.Empty)
            Next
        End Using
        RaiseEvent Completed(Me, EventArgs.Empty)
    End Sub
End Class
