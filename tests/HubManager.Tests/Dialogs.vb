Imports System.Threading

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

End Module
