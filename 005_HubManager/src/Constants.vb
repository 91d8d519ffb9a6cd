Module Constants

    ''' <summary>
    ''' Which pair of values CredentialsPage is confirming: the data location, or the user name and
    ''' password.
    ''' </summary>
    Friend Enum ConnectionType
        Database
        Credentials
    End Enum

End Module
