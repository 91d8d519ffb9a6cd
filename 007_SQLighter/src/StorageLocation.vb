''' <summary>
''' Keeps the folder for database files as module-wide state shared by all callers: it starts as the
''' application's common-data folder from AppPaths, and SetPath replaces it for every later GetPath
''' call. DatabaseProfile pairs a database name, file extension and extra text with a field map
''' chosen by profile key from one shared table.
''' </summary>
Module StorageLocation
    Private storagePath As String = AppPaths.CommonAppDataPath

    Friend Sub SetPath(path As String)
        ' No check is made, so GetPath afterwards returns exactly what was passed, Nothing
        ' included.
        storagePath = path
    End Sub

    Friend Function GetPath() As String
        Return storagePath
    End Function

    Public NotInheritable Class DatabaseProfile
        Private ReadOnly _name As String
        Private ReadOnly _extension As String
        Private ReadOnly _profileKey As String
        Private ReadOnly _extra As String
        Private ReadOnly _fields As Dictionary(Of String, String)

        ''' <summary>
        ''' Shared by all instances and built once when the class is first used; constructors only
        ''' read from it.
        ''' </summary>
        Private Shared ReadOnly profileFields As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"", New Dictionary(Of String, String) From {
                {"", ""}
            }},
            {"", New Dictionary(Of String, String) From {
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""}
            }},
            {"", New Dictionary(Of String, String)},
            {"", New Dictionary(Of String, String) From {
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""},
                {"", ""}
            }}
        }

        Public Sub New(name As String, profileKey As String, Optional extension As String = ".s3db", Optional extra As String = "")
            _name = name
            _profileKey = profileKey
            _extension = extension
            _extra = extra
            ' TryGetValue leaves _fields as Nothing when the key is absent, so the next check
            ' substitutes an empty map and _fields is never Nothing after construction; when the
            ' key is found, _fields is the shared inner dictionary itself, so changes through it
            ' would reach every profile with the same key.
            profileFields.TryGetValue(profileKey, _fields)
            If _fields Is Nothing Then
                _fields = New Dictionary(Of String, String)
            End If
        End Sub
    End Class
End Module
