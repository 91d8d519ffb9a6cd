''' <summary>
''' Turns an HTML string into PDF bytes. When the current company has a positive id, the work goes
''' to the company service that SetCompanyService stored, so that call must come first. Otherwise a
''' converter is built on the first call, with the factory chosen by process bitness, and kept in a
''' shared field for every later call. An optional footer is written to a uniquely named temp file
''' for the converter and deleted afterwards. BuildHtmlTemplate joins table strings with literal
''' braces.
''' </summary>
<Serializable>
Friend NotInheritable Class ServerPdfHandler
    ''' <summary>
    ''' Set only through SetCompanyService; a later call replaces the stored reference.
    ''' </summary>
    Private Shared mainCompanyService As CompanyService = Nothing
    Private Shared converter As TuesPechkin.IConverter = Nothing
    Friend Shared Sub SetCompanyService(ByRef c As CompanyService)
        mainCompanyService = c
    End Sub
    Friend Shared Function ConvertHtmlToPdf(htm As String,
                                footer As String,
                                pdfName As String,
                                settings As PdfSettings,
                                tOut As Integer) As Byte()
        Dim pth As String
        Dim doc As TuesPechkin.HtmlToPdfDocument
        Dim objectSettings As TuesPechkin.ObjectSettings
        Dim footerSettings As TuesPechkin.FooterSettings
        Dim bytes() As Byte

        ' For example, id 5 delegates to the company service and id 0 renders locally; in the
        ' local branch tOut only reaches the log calls.
        If (Globals.CurrentCompany.GetId() > 0) Then

            EventLogWriter.WriteLog(LogLevel.None,
                                    StringTable.GetString(-54051744) & CStr(Globals.CurrentCompany.GetId()) & StringTable.GetString(-54298159),
                                    61505,
                                    0,
                                    tOut)

            bytes = mainCompanyService.RenderPdf(htm, footer, pdfName, settings, tOut)

        Else
            If converter Is Nothing Then
                EventLogWriter.WriteLog(LogLevel.None,
                                        StringTable.GetString(-54051671),
                                        61500,
                                        0,
                                        tOut)
                ' 64-bit processes use PdfConverterFactory and 32-bit ones use ConverterFactory.
                ' Because the converter is cached, this choice is made only once per process.
                If Environment.Is64BitProcess Then
                    EventLogWriter.WriteLog(LogLevel.None,
                                            StringTable.GetString(-54051696),
                                            61507,
                                            0,
                                            0)
                    converter = PdfConverterFactory.CreateConverter()
                Else
                    EventLogWriter.WriteLog(LogLevel.None,
                                            StringTable.GetString(-54051600),
                                            61508,
                                            0,
                                            0)
                    converter = ConverterFactory.CreateConverter()
                End If
            End If
            '
            ' Set up the PDF
            '
            EventLogWriter.WriteLog(LogLevel.None,
                                    StringTable.GetString(-54051632),
                                    61501,
                                    0,
                                    tOut)
            ' Uses A4 paper, a fresh MarginSettings and pdfName as the title; the page stays
            ' portrait unless settings reports landscape.
            Dim pdfGlobalSettings As New TuesPechkin.GlobalSettings With {
            .DocumentTitle = pdfName,
            .PaperSize = Printing.PaperKind.A4,
            .Margins = New TuesPechkin.MarginSettings()
        }
            If (settings.GetLandscape()) Then pdfGlobalSettings.Orientation = TuesPechkin.GlobalSettings.PaperOrientation.Landscape

            EventLogWriter.WriteLog(LogLevel.None,
                                    StringTable.GetString(-54052044),
                                    61502,
                                    0,
                                    tOut)
            doc = New TuesPechkin.HtmlToPdfDocument
            EventLogWriter.WriteLog(LogLevel.None,
                                    StringTable.GetString(-54052078),
                                    61503,
                                    0,
                                    tOut)
            doc.GlobalSettings = pdfGlobalSettings
            objectSettings = New TuesPechkin.ObjectSettings With {.HtmlText = htm}
            ' Reset to Nothing so that the Finally block deletes a file only when a footer was
            ' actually written.
            pth = Nothing
            '
            ' Add footer?
            If (footer IsNot Nothing) Then
                ' The new Guid gives each call its own file, so concurrent conversions never
                ' overwrite each other's footer; HtmlUrl then points the converter at that path.
                pth = IO.Path.Combine(IO.Path.GetTempPath, String.Format(StringTable.GetString(-54051998), Guid.NewGuid()))
                IO.File.WriteAllText(pth, footer)
                footerSettings = New TuesPechkin.FooterSettings With {
                    .HtmlUrl = pth,
                    .ContentSpacing = 0
                }
                objectSettings.FooterSettings = footerSettings
            End If
            doc.Objects.Add(objectSettings)
            '
            ' And convert to bytes
            EventLogWriter.WriteLog(LogLevel.None,
                                    StringTable.GetString(-54052013),
                                    61504,
                                    0,
                                    tOut)
            Dim pdfBytes As Byte() = Nothing
            Try
                ' Any conversion exception is logged as Critical and then rethrown with Throw,
                ' which keeps the original stack trace for the caller.
                pdfBytes = converter.Convert(doc)
            Catch ex As Exception
                EventLogWriter.WriteLog(LogLevel.Critical,
                                        StringTable.GetString(-54051907) & ex.ToString,
                                        61506,
                                        0,
                                        0)
                Throw
            Finally
                If (footer IsNot Nothing) Then
                    Try
                        ' Delete errors are swallowed so that a failed cleanup cannot hide the
                        ' returned bytes or replace the exception being rethrown.
                        IO.File.Delete(pth)
                    Catch
                    End Try
                End If
            End Try
            bytes = pdfBytes
        End If
        Return bytes
    End Function

    Friend Shared Function BuildHtmlTemplate(timeText As String) As String
        ' The braces go in as literal characters between the table strings, so the returned text
        ' contains them exactly as appended.
        Dim footer As New Text.StringBuilder(StringTable.GetString(-54437380))
        footer.Append(StringTable.GetString(-54051949))
        footer.Append(StringTable.GetString(-54051849))
        footer.Append(StringTable.GetString(-54051878))
        footer.Append(StringTable.GetString(-54052326))
        footer.Append("{")
        footer.Append(StringTable.GetString(-54052349))
        footer.Append(StringTable.GetString(-54052252))
        footer.Append("}")
        footer.Append(StringTable.GetString(-54052165))
        footer.Append(StringTable.GetString(-54052132))
        footer.Append("{")
        footer.Append(StringTable.GetString(-54052554))
        footer.Append("}")
        footer.Append(StringTable.GetString(-54052508))
        footer.Append("}")
        footer.Append(StringTable.GetString(-54437427))
        Return footer.ToString
    End Function


End Class
