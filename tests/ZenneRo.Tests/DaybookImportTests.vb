''' <summary>Validation of day records before they are turned into documents.</summary>
<Collection("Shared caches")>
Public Class DaybookImportTests

    <Fact>
    Public Sub OnlyRecordsAfterTheEndDateAreCutOff()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "daybook-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        TestSettings.NewSettings(folder, New Dictionary(Of String, String) From {{"End_Date_for_delivery_records_to_be_processed", "2024-03-01"}})

        ' Both records are already posted, so the check after the end-date check stops them too.
        Dim before As New DayRecordInvoice With {.day_record_id = 1, .record_date = "2024-02-20", .Invoice_Posted = "Yes"}
        Dim after As New DayRecordInvoice With {.day_record_id = 2, .record_date = "2024-03-10", .Invoice_Posted = "Yes"}

        Assert.False(before.ValidateRecord(Nothing).GetFlag1())
        Assert.False(after.ValidateRecord(Nothing).GetFlag1())
        Assert.DoesNotContain(before._validationErrors, Function(m) m.Contains("end_date"))
        Assert.Contains(after._validationErrors, Function(m) m.Contains("end_date"))
    End Sub

End Class
