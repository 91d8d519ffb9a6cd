''' <summary>
''' Serializable reply whose success flag starts False and message starts Nothing, so an unfilled
''' reply reports failure.
''' </summary>
<Serializable()> _
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
Friend Class SupportMessageResponse
    Property operationSucceeded As Boolean = False
    Property message As String = Nothing
End Class
