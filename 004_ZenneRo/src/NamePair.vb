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
            SetFirst(first)
            SetSecond(second)

        End Sub

    End Class
End Module
