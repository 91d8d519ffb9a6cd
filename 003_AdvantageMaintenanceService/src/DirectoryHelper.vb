Imports System.IO

''' <summary>
''' Folders used by the backup and the file utilities. A backup share is reached as a folder path:
''' connecting checks that it can be reached, and there is no mapped drive to release afterwards.
''' </summary>
Friend Module DirectoryHelper

    ''' <summary>
    ''' Connects the backup share; throws when it cannot be reached.
    ''' </summary>
    Friend Sub ConnectShare(sharePath As String)
        If Not Directory.Exists(sharePath) Then
            Throw New DirectoryNotFoundException(sharePath)
        End If
    End Sub

    ''' <summary>
    ''' Disconnects the backup share.
    ''' </summary>
    Friend Sub DisconnectShare(sharePath As String)
    End Sub

    ''' <summary>
    ''' Creates the backup folder, and any missing parent, if it is not there yet.
    ''' </summary>
    Friend Sub EnsureDirectory(folder As String)
        Directory.CreateDirectory(folder)
    End Sub

End Module
