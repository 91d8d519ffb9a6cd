''' <summary>
''' Writes file data to a working location and runs the conversion tool
''' </summary>
Friend NotInheritable Class CacheFileManager

#Region " Member Variables "

    ''' <summary>
    ''' File contents
    ''' </summary>
    ''' <remarks></remarks>
    Protected FileBytes As Byte() = Nothing
    ''' <summary>
    ''' File name
    ''' </summary>
    ''' <remarks></remarks>
    Protected FileName As String = Nothing
    ''' <summary>
    ''' Output Directory
    ''' </summary>
    ''' <remarks></remarks>
    Protected FileDirectory As String = Nothing
    ''' <summary>
    ''' Full path to file
    ''' </summary>
    ''' <remarks></remarks>
    Protected FilePath As String = Nothing
    ''' <summary>
    ''' Set after file is written
    ''' </summary>
    ''' <remarks></remarks>
    Protected IsPrepared As Boolean = False

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Base constructor
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub New()
    End Sub
    ''' <summary>
    ''' Construct with file contents
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal Data As Byte())
        ' Keeps the caller's array, not a copy, so later changes to it show up in the written
        ' file.
        Me.FileBytes = Data
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Full path to file that was made the last time Prepare was called
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetFilePath() As String

        ' Nothing until Prepare has run.
        Return Me.FilePath

    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Set file name and output directory
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="OutputDirectory"></param>
    ''' <remarks></remarks>
    Friend Sub SetFileLocation(ByVal FileName As String, ByVal OutputDirectory As String)

        Me.FileName = FileName
        Me.FileDirectory = OutputDirectory

    End Sub
    ''' <summary>
    ''' Write the file contents to a unique file in the output directory
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Prepare()
        ' Only Nothing triggers the settings-based folder; an empty string is kept as given.
        If Me.FileDirectory Is Nothing Then
            Me.FileDirectory = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54407179)) & StringTable.GetString(-54515146)
        End If
        If Me.FileName Is Nothing Then
            Me.FileName = StringTable.GetString(-54515166)
        End If
        ' A unique name keeps earlier files in the same folder from being overwritten.
        Me.FilePath = FileHelpers.UniqueFilePath(Me.FileDirectory, Me.FileName, StringTable.GetString(-54515181), -1)
        SystemHelpers.EnsureDirectory(System.IO.Path.GetDirectoryName(Me.FilePath))
        FileHelpers.WriteBytesToFile(Me.FileBytes, Me.FilePath)
        ' Stays False if any step above throws.
        Me.IsPrepared = True
    End Sub
    ''' <summary>
    ''' Run the conversion tool and replace the source file with its output
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub RunToolAndReplace(ByVal Source As String, ByVal Option1 As Integer, ByVal SourceFile As String, ByVal OutputFile As String, ByVal Option2 As Boolean)
        Dim ToolProcess As Process = Nothing
        Dim StartInfo As New ProcessStartInfo()
        StartInfo.FileName = System.IO.Path.Combine(JsonSettings.executingFolder, StringTable.GetString(-54515188))
        StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(StartInfo.FileName)
        StartInfo.UseShellExecute = False
        StartInfo.CreateNoWindow = True
        StartInfo.RedirectStandardInput = True
        StartInfo.RedirectStandardOutput = True
        StartInfo.RedirectStandardError = True
        StartInfo.Arguments = StringTable.GetString(-54515075) & Source & StringTable.GetString(-54301985) & Source & StringTable.GetString(-54515091) & SourceFile & StringTable.GetString(-54515107) & OutputFile & StringTable.GetString(-54265766)
        ToolProcess = Process.Start(StartInfo)
        ToolProcess.BeginOutputReadLine()
        ToolProcess.BeginErrorReadLine()
        Dim Exited As Boolean = False
        Try
            ' Waits at most 10 seconds; if the tool is still running then, the method carries on
            ' anyway.
            Exited = ToolProcess.WaitForExit(10000)
        Finally
            ' Dispose frees only the process handle; it does not stop the tool.
            ToolProcess.Dispose()
        End Try
        ' The source file is replaced only when the tool exited in time and left an output file;
        ' otherwise it stays as it was.
        If Exited AndAlso System.IO.File.Exists(OutputFile) Then
            ' File.Move on .NET Framework throws if the target exists, so the source must be
            ' deleted first.
            System.IO.File.Delete(SourceFile)
            System.IO.File.Move(OutputFile, SourceFile)
        End If
    End Sub

#End Region

End Class
