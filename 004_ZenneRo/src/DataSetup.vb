''' <summary>
''' The company thread's data steps before the licence check: PrepareData clears the process state
''' in Globals, LoadData marks it ready.
''' </summary>
Friend Module DataSetup

    Friend Sub PrepareData()
        Globals.SetInitialized(False)
        Globals.Warnings = New List(Of String)
    End Sub

    Friend Sub LoadData()
        Globals.SetInitialized(True)
    End Sub

End Module
