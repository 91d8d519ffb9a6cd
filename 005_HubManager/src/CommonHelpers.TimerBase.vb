Partial Module CommonHelpers

    Partial Friend Class TimerBase

        ''' <summary>
        ''' (Re)starts the timer so the callback runs once after the due time plus delay.
        ''' </summary>
        Friend Sub Restart(ByVal delay As Integer)
            _ticks = 0
            If _timer Is Nothing Then _timer = New System.Threading.Timer(AddressOf OnTimer)
            _timer.Change(_dueTime + delay, System.Threading.Timeout.Infinite)
        End Sub

        Private Sub OnTimer(ByVal state As Object)
            _ticks += 1
            If _callback IsNot Nothing Then _callback()
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        End Sub

    End Class

End Module
