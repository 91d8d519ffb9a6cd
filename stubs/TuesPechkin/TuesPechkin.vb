' Stand-in for TuesPechkin, the HTML-to-PDF wrapper around an embedded HTML renderer, which is not served
' and not rebuilt. It holds only the members 004_ZenneRo calls (ServerPdfHandler, ConverterFactory,
' PdfConverterFactory). The converter does no layout: it hands back a minimal valid PDF document that holds
' the document's text (the HTML with its tags removed, then the footer file's text), one line a row.
Imports System.Text

Public Interface IDeployment
End Interface

Public Class TempFolderDeployment
    Implements IDeployment
End Class

Public Class Win32EmbeddedDeployment
    Implements IDeployment
    ''' <summary>
    ''' The physical deployment is ignored here, whereas TuesPechkin's embedded deployments unpack
    ''' the bundled wkhtmltox library into the folder that deployment gives.
    ''' </summary>
    Public Sub New(physical As IDeployment)
    End Sub
End Class

Public Class Win64EmbeddedDeployment
    Implements IDeployment
    Public Sub New(physical As IDeployment)
    End Sub
End Class

Public Interface IToolset
End Interface

Public Class PdfToolset
    Implements IToolset
    Public Sub New(deployment As IDeployment)
    End Sub
End Class

Public Interface IConverter
    Function Convert(document As HtmlToPdfDocument) As Byte()
End Interface

Public Class MarginSettings
End Class

Public Class GlobalSettings
    Public Enum PaperOrientation
        Portrait
        Landscape
    End Enum
    Public Property DocumentTitle As String
    Public Property PaperSize As Drawing.Printing.PaperKind = Drawing.Printing.PaperKind.A4
    Public Property Margins As MarginSettings
    Public Property Orientation As PaperOrientation = PaperOrientation.Portrait
End Class

Public Class FooterSettings
    Public Property HtmlUrl As String
    Public Property ContentSpacing As Double
End Class

Public Class ObjectSettings
    Public Property HtmlText As String
    Public Property FooterSettings As FooterSettings
End Class

Public Class HtmlToPdfDocument
    Public Property GlobalSettings As New GlobalSettings
    Public Property Objects As New List(Of ObjectSettings)
End Class

Public Class ThreadSafeConverter
    Implements IConverter

    Private ReadOnly sync As New Object

    Public Sub New(toolset As IToolset)
    End Sub

    Public Function Convert(document As HtmlToPdfDocument) As Byte() Implements IConverter.Convert
        SyncLock sync
            Dim lines As New List(Of String)
            For Each o In document.Objects
                lines.AddRange(TextLines(o.HtmlText))
                ' A footer HtmlUrl that is not an existing local file is dropped without error,
                ' whereas TuesPechkin hands the URL to wkhtmltopdf to load.
                If o.FooterSettings IsNot Nothing AndAlso IO.File.Exists(o.FooterSettings.HtmlUrl) Then
                    lines.AddRange(TextLines(IO.File.ReadAllText(o.FooterSettings.HtmlUrl)))
                End If
            Next
            Dim landscape = document.GlobalSettings.Orientation = GlobalSettings.PaperOrientation.Landscape
            ' Page size comes only from Orientation, as A4 in points (595 by 842, swapped for
            ' landscape). PaperSize, Margins and the footer's ContentSpacing are ignored, whereas
            ' TuesPechkin passes them to wkhtmltopdf.
            Return BuildPdf(document.GlobalSettings.DocumentTitle, lines, If(landscape, 842, 595), If(landscape, 595, 842))
        End SyncLock
    End Function

    Private Shared Function TextLines(html As String) As IEnumerable(Of String)
        If html Is Nothing Then Return New String() {}
        Dim t = Text.RegularExpressions.Regex.Replace(html, "<(br|/p|/div|/tr|/h[1-6]|/li)[^>]*>", vbLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
        t = Text.RegularExpressions.Regex.Replace(t, "<[^>]*>", "")
        t = Net.WebUtility.HtmlDecode(t)
        Return t.Split(ChrW(10)).Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0)
    End Function

    Private Shared Function PdfString(s As String) As String
        Return "(" & s.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ")"
    End Function

    Private Shared Function BuildPdf(title As String, lines As List(Of String), width As Integer, height As Integer) As Byte()
        Dim content As New StringBuilder("BT /F1 11 Tf 14 TL 50 " & (height - 60) & " Td" & vbLf)
        For Each l In lines
            content.Append(PdfString(l)).Append(" Tj T*" & vbLf)
        Next
        content.Append("ET")
        Dim body = Encoding.GetEncoding(1252).GetBytes(content.ToString())
        Dim objects As New List(Of String) From {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & width & " " & height & "] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & body.Length & " >>" & vbLf & "stream" & vbLf & Encoding.GetEncoding(1252).GetString(body) & vbLf & "endstream",
            "<< /Title " & PdfString(If(title, "")) & " /Producer (TuesPechkin stand-in) >>"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Count - 1
            offsets.Add(Encoding.GetEncoding(1252).GetByteCount(pdf.ToString()))
            pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
        Next
        Dim xref = Encoding.GetEncoding(1252).GetByteCount(pdf.ToString())
        pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            pdf.Append(o.ToString("0000000000")).Append(" 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R /Info 6 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.GetEncoding(1252).GetBytes(pdf.ToString())
    End Function
End Class
