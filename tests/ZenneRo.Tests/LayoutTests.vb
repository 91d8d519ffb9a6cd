''' <summary>
''' Checks the binary layout helpers for the data files: record sizes and account offsets picked by
''' product version, dates stored as day numbers, little-endian integers and doubles, and
''' fixed-width code page 1252 text. UseProductCode sets the version that later GetRecordSize calls
''' read, so within a test the order of calls decides every expected size. The shared collection
''' keeps these tests from running in parallel with the other tests in that collection.
''' </summary>
<Collection("Data file session")>
Public Class LayoutTests

    <Fact>
    Public Sub RecordSizesFollowTheProductVersion()
        ' Version 20 has a PRICE record of 136 bytes. Versions 26 and 30 widen it to 152 and 174
        ' bytes.
        UseProductCode(20)
        Assert.Equal(136, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PRICE))
        ' A file the version does not have gives 0, not an error.
        Assert.Equal(0, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT))
        UseProductCode(26)
        Assert.Equal(152, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PRICE))
        Assert.Equal(5374, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES))
        Assert.Equal(1077, Sage50FileLayout.GetRecordSizeByKind(Sage50FileLayout.RecordKind.ACCOUNT_CATEGORY_KEY))
        UseProductCode(30)
        Assert.Equal(174, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PRICE))
        Assert.Equal(6312, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES))
    End Sub

    <Fact>
    Public Sub AccountOffsetsMoveWithTheVersion()
        ' The adjustment is 0 for versions 21 and 17 and grows with newer versions: 4839 at 26,
        ' 5735 at 29 and 5755 at 31.
        Assert.Equal(0, Sage50FileLayout.GetVersionSizeAdjust(21))
        Assert.Equal(4839, Sage50FileLayout.GetVersionSizeAdjust(26))
        Assert.Equal(5735, Sage50FileLayout.GetVersionSizeAdjust(29))
        Assert.Equal(5755, Sage50FileLayout.GetVersionSizeAdjust(31))
        Assert.Equal(0, Sage50FileLayout.GetVersionSizeAdjust(17))
        ' The base offset here equals the version-26 adjustment of 4839.
        Assert.Equal(4839, SageRecordReader.RecordBaseOffset)
    End Sub

    <Fact>
    Public Sub DatesAreDayNumbersFromTheBaseDate()
        ' Day 1 is 1970-01-01, so day n is n − 1 days after it. 2024-01-01 lies 54×365 + 13 leap
        ' days = 19723 days later, which makes it day 19724.
        Assert.Equal(New Date(1970, 1, 1), Sage50FileLayout.DateFromDayNumber(1))
        Assert.Equal(CUShort(19724), Sage50FileLayout.ToDayNumber(New Date(2024, 1, 1)))
        ' 19724 = &H4D0C, stored low byte first.
        Assert.Equal(New Date(2024, 1, 1), Sage50FileLayout.ReadDate(New Byte() {0, &HC, &H4D}, 1))
        ' A date before the base cannot be stored and becomes day 0.
        Assert.Equal(CUShort(0), Sage50FileLayout.ToDayNumber(New Date(1969, 12, 1)))
        ' The write starts at offset 2, so the two-byte day number fills the last two bytes of
        ' this 4-byte buffer and reads back unchanged.
        Dim buffer(3) As Byte
        Sage50FileLayout.WriteDayNumber(buffer, New Date(2030, 6, 15), 2)
        Assert.Equal(New Date(2030, 6, 15), Sage50FileLayout.ReadDate(buffer, 2))
    End Sub

    <Fact>
    Public Sub NumbersAreStoredLowByteFirst()
        Dim buffer(11) As Byte
        ' The value is written at offset 1 as 78 56 34 12, and byte 0 stays zero.
        Sage50FileLayout.WriteInt32(buffer, &H12345678, 1)
        Assert.Equal(New Byte() {0, &H78, &H56, &H34, &H12}, buffer.Take(5).ToArray())
        Assert.Equal(&H12345678, Sage50FileLayout.ReadInt32(buffer, 1))
        ' The same two bytes FF FF read as −1 when signed and 65535 when unsigned.
        Dim minusOne As Byte() = {&HFF, &HFF}
        Assert.Equal(CShort(-1), Sage50FileLayout.ReadInt16(minusOne, 0))
        Assert.Equal(CUShort(65535), Sage50FileLayout.ReadUInt16(minusOne, 0))
        Sage50FileLayout.WriteDouble(buffer, 1234.5, 3)
        Assert.Equal(1234.5, Sage50FileLayout.ReadDouble(buffer, 3))
        ' A stored NaN reads back as 0.0, not NaN.
        Assert.Equal(0.0, Sage50FileLayout.ReadDouble(BitConverter.GetBytes(Double.NaN), 0))
        ' A field that runs past the end of the record is an error, not a short read.
        Assert.ThrowsAny(Of Exception)(Function() Sage50FileLayout.ReadInt32(buffer, 9))
    End Sub

    <Fact>
    Public Sub TextIsFixedWidthCodePage1252()
        Dim buffer(9) As Byte
        ' "AB" is padded with spaces (0x20) to the field width of 4, and the byte after the field
        ' stays 0.
        Sage50FileLayout.WriteFixedString(buffer, "AB", 1, 4)
        Assert.Equal(New Byte() {0, &H41, &H42, &H20, &H20, 0}, buffer.Take(6).ToArray())
        ' 0xA3 in code page 1252 maps to U+00A3. The 5-byte read keeps the two padding spaces.
        buffer(5) = &HA3
        Assert.Equal("AB  " & ChrW(&HA3), Sage50FileLayout.ReadCp1252String(buffer, 1, 5))
    End Sub

End Class
