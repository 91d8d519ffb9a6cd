''' <summary>
''' The column readers the SQL Server sync jobs (phone sync, Ixnorex, company sync) map rows with.
''' </summary>
Public Class DataAccessTests

    <Fact>
    Public Sub NullColumnsReadAsTheCallerAsks()
        Dim table As New DataTable()
        table.Columns.Add("name", GetType(String))
        table.Columns.Add("edited", GetType(DateTime))
        table.Rows.Add("ACME", New DateTime(2024, 1, 2))
        ' The second row is DBNull in both columns, so each reader's treatment of a null can be
        ' checked.
        table.Rows.Add(DBNull.Value, DBNull.Value)
        Dim reader As IDataReader = table.CreateDataReader()

        reader.Read()
        Assert.Equal("ACME", DataAccess.ReadString(reader, 0))
        Assert.Equal(New DateTime(2024, 1, 2), DataAccess.ReadDate(reader, 1))

        reader.Read()
        ' By default a null text column reads as Nothing; passing False as the third argument
        ' gives an empty string instead.
        Assert.Null(DataAccess.ReadString(reader, 0))
        Assert.Equal(String.Empty, DataAccess.ReadString(reader, 0, False))
        ' A null date reads as SqlDateTime.MinValue, the earliest value SQL Server's datetime
        ' holds, rather than throwing.
        Assert.Equal(CDate(SqlTypes.SqlDateTime.MinValue), DataAccess.ReadDate(reader, 1))
    End Sub

    <Fact>
    Public Sub ReadingANonTextColumnAsTextThrowsUnlessTheCallerAsksForEmpty()
        Dim table As New DataTable()
        table.Columns.Add("id", GetType(Integer))
        table.Rows.Add(7)
        Dim reader As IDataReader = table.CreateDataReader()
        reader.Read()

        ' An integer column read as text throws InvalidCastException by default; passing False
        ' turns this into an empty string.
        Assert.Throws(Of InvalidCastException)(Function() DataAccess.ReadString(reader, 0))
        Assert.Equal(String.Empty, DataAccess.ReadString(reader, 0, False))
    End Sub

End Class
