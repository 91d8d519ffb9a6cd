Imports System.IO
Imports System.Reflection

''' <summary>
''' The transaction-import folder watcher (FolderWatchService). Its Run stops at the licence check
''' (operation 124 or 138), so the tests begin behind it, at the handler its watcher calls.
''' </summary>
<Collection("ZenneRo settings")>
Public Class FolderWatchTests

    ''' <summary>
    ''' Each test gets its own instance and so its own fresh root folder.
    ''' </summary>
    Private ReadOnly root As String

    Public Sub New()
        root = Path.Combine(Path.GetTempPath(), "areaD-import-" & Guid.NewGuid().ToString("N"))
        ' Points the import root at the temporary folder. Moving unknown or system-generated files
        ' is switched off, and no e-mail is sent.
        TestSettings.NewSettings(root, New Dictionary(Of String, String) From {
            {"abm_import_root_directory_path", root},
            {"abm_import_move_unknown_file_types_to_processed_folder", "False"},
            {"abm_enable_moving_system_generated_files_to_processed", "False"},
            {"abm_advantage_email_addresses_for_import_history", ""},
            {"abm_send_file_with_email", "False"}})
        ' The current company (id 0) is set before CreateFolders runs.
        Dim company As New ZenneRo.Company()
        company.SetId(0)
        Globals.CurrentCompany = company
        FolderWatchService.CreateFolders()
    End Sub

    Private Shared Sub HandOn(path As String)
        ' Finds the private shared handler by name through reflection. Exceptions it throws come
        ' back wrapped in TargetInvocationException.
        GetType(FolderWatchService).GetMethod("singlePointFileCreatedOrRenamed", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {path})
    End Sub

    <Fact>
    Public Sub ADroppedFileIsImportedAndFiledWhileNstrFilesStay()
        Dim watchFolder As String = FolderWatchService.GetWatchFolder()
        Dim pay As String = Path.Combine(watchFolder, "pay.csv")
        Dim marker As String = Path.Combine(watchFolder, "batch.nstr")
        File.WriteAllText(pay, "Type,Account,Net" & vbCrLf & "SI,A001,10.00" & vbCrLf)
        File.WriteAllText(marker, "x")

        HandOn(pay)
        HandOn(marker)

        ' The imported file must leave the watch folder and land in exactly one of the archive or
        ' reject folders, which is why Xor is used. The .nstr marker must stay where it is.
        Assert.False(File.Exists(pay))
        Assert.True(File.Exists(Path.Combine(FolderWatchService.GetArchiveFolder(), "pay.csv")) Xor File.Exists(Path.Combine(FolderWatchService.GetRejectFolder(), "pay.csv")))
        Assert.True(File.Exists(marker))

        ' The next export of the same name is imported and filed as well.
        File.WriteAllText(pay, "Type,Account,Net" & vbCrLf & "SI,A001,20.00" & vbCrLf)
        ' A second file with a name already handled is still processed.
        HandOn(pay)
        Assert.False(File.Exists(pay))
    End Sub

    <Fact>
    Public Sub FilingUnderATakenNameNumbersTheNewFile()
        ' Archiving a name that is already taken keeps the first file as "pay.csv" and saves the
        ' second as "1 - pay.csv".
        For Each text As String In {"first", "second"}
            Dim dropped As String = Path.Combine(FolderWatchService.GetWatchFolder(), "pay.csv")
            File.WriteAllText(dropped, text)
            FolderWatchService.ArchiveFile(dropped)
        Next

        Assert.Equal("first", File.ReadAllText(Path.Combine(FolderWatchService.GetArchiveFolder(), "pay.csv")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(FolderWatchService.GetArchiveFolder(), "1 - pay.csv")))
    End Sub

End Class
