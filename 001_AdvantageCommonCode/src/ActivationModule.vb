''' <summary>
''' Keeps one module-wide flag. TryActivate sets it to True when a token exactly matches a phrase
''' loaded from resources. IsActivated reports the flag, and no code here sets it back to False.
''' </summary>
Friend Module ActivationModule

  Private passPhrase As String = ResourceStrings.GetString(852997826)
  Private allow As Boolean = False


  Friend Function TryActivate(ByVal paramToken As String) As Boolean

    If paramToken.Equals(passPhrase) Then
      allow = True
      Return True
    End If

    Return False
  End Function

  Friend Function IsActivated() As Boolean
    Return allow
  End Function


End Module
