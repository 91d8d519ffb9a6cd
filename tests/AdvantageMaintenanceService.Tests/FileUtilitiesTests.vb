Imports System.IO

Public Class FileUtilitiesTests

    <Fact>
    Public Sub CreateUniqueFilePathCreatesTheFolderAndSkipsATakenName()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' The missing folder is created, and the slash is dropped from the base name, giving a
        ' path ending in payslip.txt.
        Dim first As String = FileUtilities.CreateUniqueFilePath(folder, "pay/slip", ".txt", 0)
        Assert.True(Directory.Exists(folder))
        Assert.EndsWith("payslip.txt", first)
        FileUtilities.WriteBytesToFile(New Byte() {1}, first)
        ' Once that name is taken by a written file, the same request must give another path that
        ' does not exist yet.
        Dim second As String = FileUtilities.CreateUniqueFilePath(folder, "pay/slip", ".txt", 0)
        Assert.NotEqual(first, second)
        Assert.False(File.Exists(second))
        File.Delete(first)
        Directory.Delete(folder)
    End Sub

End Class
