Imports AdvantageCommonCode
Imports System.Text
Imports System.IO

Namespace Global.VelveTec
''' <summary>
''' Directory.GetFiles throws if a directory does not exist, and nothing in this module catches it,
''' so a missing scripts folder fails the caller at startup.
''' </summary>
Public Module SqlScripting

#Region " Members "

    ''' <summary>
    ''' Both locations point to the same folder, so processed copies are written next to the source
    ''' scripts.
    ''' </summary>
    Private ReadOnly SQL_CORE_SCRIPTS_LOCATION As Object = "C:\ZalriFen, LLC\Scripts\" ' It might be possible to enhance these to be dynamic somehow, but for now we know it will be saved here with the installer.

    Private ReadOnly SQL_SCRIPT_SAVE_LOCATION As Object = "C:\ZalriFen, LLC\Scripts\"

#End Region 'Members

#Region "SqlScripting"

    ''' <summary>
    ''' This is called at the start of each app and gets the core scripts used for massive operations like copying order databases.
    ''' </summary>
    Public Sub saveCoreScripts()
        ' Get scripts directory.
        '  Currently, the scripts come installed on the machine.

        Dim coreScriptLocation As String = SQL_CORE_SCRIPTS_LOCATION

        ' Get each script. Save the location.
        '  Unwrap the sql script. Save location of unwrapped script.

        ' This part holds for when the script is saved out.
        Dim saveLocation As String = SQL_SCRIPT_SAVE_LOCATION

        ' Just bulk unwrap all scripts and save them to the one location for later use.
        unwrapAndSaveScriptsInDirectory(coreScriptLocation, saveLocation)

    End Sub

    ''' <summary>
    ''' Unwraps the scripts so they can be used. Then saves them to a specific location.
    ''' </summary>
    Private Sub unwrapAndSaveScriptsInDirectory(theDirectory As String, saveToDirectory As String)

        ' Get all scripts in directory.
        Dim files As String() = Directory.GetFiles(theDirectory)

        ' Unwrap each file.
        For Each aFile As String In files
            ' Each non-.sql file shows a modal message box and is skipped. Every such file blocks
            ' the caller until the box is dismissed.
            If isValidSqlScript(aFile) Then
                ' Unwrap.
                unwrapAndSaveScript(aFile, saveToDirectory)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Gets a SQL command and saves it to a directory within the application. This intially and typically represents a wrapped script.
    ''' </summary>
    Private Sub unwrapAndSaveScript(theSqlScriptLocation As String, theSaveLocation As String)

        ' Get the script.
        ' Unwrap the script.
        ' Save the SQL to a directory within theSaveLocation location.

        Dim unwrappedScript As String = getUnwrappedScript(getSqlScript(theSqlScriptLocation))

        ' Only the file name is kept from the source path, so the output always lands directly in
        ' theSaveLocation.
        Dim saveFileLocation As String = getSqlScriptSaveLocation(theSqlScriptLocation, theSaveLocation)

        saveSqlScript(saveFileLocation, unwrappedScript)

    End Sub

    Private Function getSqlScript(sqlScriptFileLocation As String) As String

        Dim sqlScriptToReturn As String = String.Empty

        ' Open it and get it.
        If Path.GetExtension(sqlScriptFileLocation) = ".sql" Then
            ' Encoding.Default is the machine's ANSI code page. A UTF-8 script with non-ASCII
            ' characters can be read with altered characters.
            Using sr As New StreamReader(sqlScriptFileLocation, System.Text.Encoding.Default)
                sqlScriptToReturn = sr.ReadToEnd()
            End Using
        End If

        ' For a path without the .sql extension, this returns an empty string rather than
        ' throwing.
        Return sqlScriptToReturn

    End Function

    Private Function getSqlScripts(sqlScriptDirectory As String) As List(Of String)

        Dim sqlScriptsToReturn As New List(Of String)

        ' Get all files in the folder.

        Dim filesInFolder As String() = Directory.GetFiles(sqlScriptDirectory)

        ' Non-.sql files still add an entry (an empty string), so the list holds one entry per
        ' file in the folder.
        For Each aFile In filesInFolder

            Dim sqlScript As String = getSqlScript(aFile)

            sqlScriptsToReturn.Add(sqlScript)

        Next

        Return sqlScriptsToReturn

    End Function

    Private Sub saveSqlScript(saveFileLocation As String, theSqlScript As String)

        ' Save a file in the specific location.
        Using sw As New StreamWriter(saveFileLocation)
            ' This replaces any existing file. WriteLine adds a trailing newline after the script.
            sw.WriteLine(theSqlScript)
        End Using

    End Sub

    ''' <summary>
    ''' Gets the script save file location.
    ''' </summary>
    Private Function getSqlScriptSaveLocation(fileLocation As String, saveLocation As String) As String

        ' AppendToFileName builds the name with ".s". Only the resulting file name is used, and it
        ' is combined with the save directory.
        Dim fileName As String = System.IO.Path.GetFileName(ExtensionMethods.AppendToFileName(fileLocation, ".s"))

        Return Path.Combine(saveLocation, fileName)

    End Function

    ''' <summary>
    ''' Gets the unwrapped SQL command that will be used to do the primary operation.
    ''' </summary>
    Private Function getUnwrappedScript(sqlScript As String) As String

        ' "Unwrapping" is done with StringCipher.EncryptString, so the saved file holds its output
        ' rather than the plain SQL.
        Return StringCipher.EncryptString(sqlScript, False, False)

    End Function

#End Region 'SqlScripting

#Region " Validation "

    ''' <summary>
    ''' Verifies that all files in a directory are SQL scripts.
    ''' </summary>
    Private Function verifySqlScriptDirectory(theDirectory As String) As Boolean

        ' This stops at the first non-.sql file and shows a message box for that file only.
        Dim fileLocations As String() = Directory.GetFiles(theDirectory)

        For Each theFile In fileLocations
            If Not isValidSqlScript(theFile) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Verifies that a file is indeed a sql script.
    ''' </summary>
    Private Function isValidSqlScript(fileLocation As String) As Boolean

        ' The comparison is case-sensitive, so "script.SQL" is rejected. GetExtension includes the
        ' leading dot.
        If Path.GetExtension(fileLocation) <> ".sql" Then
            MsgBox(String.Format("Not a valid SQL Script: {0}", fileLocation))
            Return False
        End If

        Return True

    End Function

#End Region 'Validation

End Module
End Namespace
