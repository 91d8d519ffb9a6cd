Imports System.Text

<Collection("ZenneRo settings")>
Public Class PdfTests

    Public Sub New()
        TestSettings.UseEventLog()
    End Sub

    ' Job: HTML is rendered to a PDF document on company 0, A4, with the footer file's text and
    ' landscape taken from PdfSettings.
    <Fact>
    Public Sub ConvertHtmlToPdf_ReturnsPdfWithTextAndFooter()
        Globals.CurrentCompany = New Company()
        Dim settings As New PdfSettings
        settings.SetLandscape(True)

        Dim bytes = ServerPdfHandler.ConvertHtmlToPdf("<html><body><h1>Purchase order 42</h1><p>Total &amp; VAT</p></body></html>", "<p>Page footer</p>", "PO42", settings, 0)

        Dim text = Encoding.GetEncoding(1252).GetString(bytes)
        Assert.StartsWith("%PDF-1.4", text)
        Assert.EndsWith("%%EOF" & vbLf, text)
        Assert.Contains("(Purchase order 42) Tj", text)
        Assert.Contains("(Total & VAT) Tj", text)
        Assert.Contains("(Page footer) Tj", text)
        Assert.Contains("/MediaBox [0 0 842 595]", text)
        Assert.Contains("/Title (PO42)", text)
        ' The cross-reference table points at each object.
        Dim xref = CInt(text.Substring(text.LastIndexOf("startxref") + 10).Split(ChrW(10))(0))
        Assert.StartsWith("xref", text.Substring(xref))
        Dim firstObject = CInt(text.Substring(xref).Split(ChrW(10))(3).Substring(0, 10))
        Assert.StartsWith("1 0 obj", text.Substring(firstObject))
    End Sub
End Class
