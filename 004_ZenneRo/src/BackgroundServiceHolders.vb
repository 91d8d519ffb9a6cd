Friend Module BackgroundServiceHolders

    ''' <summary>
    ''' Keeps only the IndexHolder passed to the constructor.
    ''' </summary>
    Friend NotInheritable Class BackgroundServiceHandle
        Private _index As IndexHolder

        Friend Sub New(ByVal service As BackgroundServiceManagement.BackgroundService, ByVal index As IndexHolder)
            _index = index
        End Sub
    End Class

End Module
