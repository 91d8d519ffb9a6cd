' Option Compare Binary makes string comparisons in this file case-sensitive. ReportPage builds
' its output by logging progress, adding two content blocks through ReportBase, then running the
' body and finish steps.
Option Compare Binary

Friend NotInheritable Class ReportPage
    Inherits ReportBase

    Friend Sub New(ByVal title As String)
        MyBase.New(title, False)
    End Sub

    Protected Overrides Sub BuildOutput()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722251032), 62723, 0, 0)
        MyBase.AddContent(StringResolver.ResolveString(-722251069), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722251129), 62724, 0, 0)
        Dim content As String = StringResolver.ResolveString(-722251174) & CStr(91) & StringResolver.ResolveString(-722251023)
        MyBase.AddContent(content, Nothing, 0, False)
        BuildBody()
        ' OutputCode is 14 only while FinishOutput runs. Afterwards it is set to 91, the same
        ' number written into the second content block.
        OutputCode = CStr(14)
        FinishOutput()
        OutputCode = CStr(91)
    End Sub

    Protected Overrides Sub FinishOutput()
    End Sub

    Private Sub BuildBody()
    End Sub
End Class
