''' <summary>
''' The call to the licence server made by JsonManipulation.GetUserList. No licence server can be
''' reached from this build, so it refuses, as the licence checks expect a failed call to.
''' </summary>
Friend Module Payload

    Friend Function performRequestAndGetResponse(ByVal query As String) As String
        Throw New AdvantageCommonCode.RecoverableException("The licence server refused the request.")
    End Function

End Module
