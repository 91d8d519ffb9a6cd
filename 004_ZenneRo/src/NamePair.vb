''' <summary>
''' Keeps a pair of strings that the constructor sets through private setters and that getFirst and
''' getSecond read back. Nothing is stored as given.
''' </summary>
Friend Module PairHolder
    Partial Friend NotInheritable Class NamePair

        Private _first As String
        Private _second As String

        ''' <summary>
        ''' The constructor clears both fields to Nothing before storing the arguments.
        ''' </summary>
        Friend Sub New(ByVal first As String, ByVal second As String)

            SetFirst(Nothing)
            SetSecond(Nothing)
            ' These later calls overwrite the Nothing values, so the final fields are exactly the
            ' arguments.
            SetFirst(first)
            SetSecond(second)

        End Sub

        Friend Function getFirst() As String
            Return _first
        End Function

        Private Sub SetFirst(ByVal value As String)
            _first = value
        End Sub

        Friend Function getSecond() As String
            Return _second
        End Function

        Private Sub SetSecond(ByVal value As String)
            _second = value
        End Sub

    End Class
End Module
