''' <summary>
''' Sage Pastel Accounts Plugin Framework Exception
''' </summary>
Public NotInheritable Class SageServiceException
    Inherits AdvantageCommonCode.RecoverableException
    ''' <summary>
    ''' Sage Pastel Accounts Plugin Framework Exception caused by an Sage Pastel Accounts error
    ''' </summary>
    ''' <param name="pMessage"></param>
    Public Sub New(ByVal pMessage As String)
        ' pMessage is wrapped in fixed text, so pass only the error text itself.
        MyBase.New("Sage Pastel Accounts Plugin Exception: " & pMessage & " was returned by Sage Pastel Accounts.")
    End Sub
End Class
