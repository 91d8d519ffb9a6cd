''' <summary>
''' The column readers of the SQL Server sync jobs.
''' </summary>
Public Class DataAccessMendTests

    <Fact>
    Public Sub ReadingANonTextColumnAsTextThrowsUnlessTheCallerAsksForEmpty()
        Dim table As New DataTable()
        table.Columns.Add("id", GetType(Integer))
        table.Rows.Add(7)
        Dim reader As IDataReader = table.CreateDataReader()
        reader.Read()

        Assert.Throws(Of InvalidCastException)(Function() DataAccess.ReadString(reader, 0))
        Assert.Equal(String.Empty, DataAccess.ReadString(reader, 0, False))
    End Sub

End Class
