Imports System.Threading
Imports AdvantageCommonCode

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal windows an action opens: each one, once shown, is handed to respond, which
''' returns the result to close it with (None leaves it to respond). Gives the captions in order.
''' </summary>
Friend Module Dialogs

    Friend Function Answer(action As Action, respond As Func(Of Form, DialogResult)) As List(Of String)
        Dim captions As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 150}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Modal AndAlso f.Visible AndAlso seen.Add(f) Then
                                           captions.Add(f.Text)
                                           Dim result As DialogResult = respond(f)
                                           If result <> DialogResult.None Then f.DialogResult = result
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return captions
    End Function

    ''' <summary>Every modal window is closed with OK.</summary>
    Friend Function AnswerOk(action As Action) As List(Of String)
        Return Answer(action, Function(f) DialogResult.OK)
    End Function

    ''' <summary>A folder of its own for one test.</summary>
    Friend Function NewFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "hubtests-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>Opens the wizard for the flags and runs steps on it once it shows; other windows get OK.</summary>
    Friend Function RunWizard(flags As LicenceSetupHelper.TerminationReason, steps As Action(Of FrmSetupWizard)) As List(Of String)
        Dim failure As Exception = Nothing
        Dim captions = Dialogs.Answer(Sub()
                                          Dim ex = Assert.Throws(Of RecoverableException)(Sub() LicenceSetupHelper.ShowSetupWizard(flags))
                                          Assert.Equal(String.Empty, ex.Message)
                                      End Sub,
                                      Function(f)
                                          Dim wizard = TryCast(f, FrmSetupWizard)
                                          If wizard Is Nothing Then Return DialogResult.OK
                                          f.BeginInvoke(Sub()
                                                            Try
                                                                steps(wizard)
                                                            Catch ex As Exception
                                                                failure = ex
                                                            Finally
                                                                wizard.GetWizard().Cancel()
                                                            End Try
                                                        End Sub)
                                          Return DialogResult.None
                                      End Function)
        If failure IsNot Nothing Then Throw failure
        Return captions
    End Function

    ''' <summary>An accounts data folder whose marker holds the version byte and the company name.</summary>
    Friend Function AccountsFolder(version As Byte, company As String) As String
        Dim folder As String = Dialogs.NewFolder()
        Dim bytes As New List(Of Byte) From {version, 0, 0}
        bytes.AddRange(Text.Encoding.GetEncoding(1252).GetBytes(company.PadRight(60)))
        IO.File.WriteAllBytes(folder & ResourceStrings.GetString(-54035798), bytes.ToArray())
        Return folder
    End Function

    ''' <summary>A payroll data folder: the company row, then one employee.</summary>
    Friend Function PayrollFolder() As String
        Dim folder As String = NewFolder()
        IO.File.WriteAllLines(folder & ResourceStrings.GetString(-95962818), {"Acme Payroll, 2024-03-31", "101, Smith"})
        Return folder
    End Function

End Module
