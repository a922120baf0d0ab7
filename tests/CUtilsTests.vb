Imports System.IO
Imports MELSAVEL
Imports Xunit

Public Class CUtilsTests

    <Fact>
    Public Sub ConvertBytesToInt16_ReadsMsbFirstInTwosComplement()
        ' MSB first: 01 02 gives 1*256+2 = 258, FF FE gives 65534-65536 = -2, and 80 00 gives the
        ' minimum Int16.
        Assert.Equal(CShort(258), CUtils.ConvertBytesToInt16(&H1, &H2))
        Assert.Equal(CShort(-2), CUtils.ConvertBytesToInt16(&HFF, &HFE))
        Assert.Equal(CShort(-32768), CUtils.ConvertBytesToInt16(&H80, &H0))
    End Sub

    <Fact>
    Public Sub HexHelpers_ConvertBothWays()
        Assert.Equal("0xFF", CUtils.Int16ToHexString(255))
        ' A negative value gives an empty string, a lone "0x" or non-hex text gives -1, the prefix
        ' and hex digits match in either case, and Nothing converts to "".
        Assert.Equal("", CUtils.Int16ToHexString(-1))
        Assert.Equal(31, CUtils.HexStringToInt("0X1f"))
        Assert.Equal(-1, CUtils.HexStringToInt("0x"))
        Assert.Equal(-1, CUtils.HexStringToInt("zz"))
        Assert.Equal(New Byte() {&HA, &HFF}, CUtils.HexStringToByteArray("0aFF"))
        Assert.Equal("0AFF", CUtils.ByteArrayToHexString({&HA, &HFF}))
        Assert.Equal("", CUtils.ByteArrayToHexString(Nothing))
    End Sub

    <Fact>
    Public Sub TextHelpers_CleanText()
        ' CR and LF each become a space, and ';' becomes '.'.
        Assert.Equal("a  b.c", CUtils.TextToLine("a" & vbCrLf & "b;c"))
        ' The text is trimmed, uppercased, stripped of '-' and '!', and the double space is
        ' collapsed to one.
        Assert.Equal("ABC D", CUtils.StringToUpperSimpleChars(" ab-c  d!"))
        ' Each of ':', '.', '?', '/' and '\' becomes '_'.
        Assert.Equal("a_b_c_d_e_f", CUtils.ReplaceBudcharacters("a:b.c?d/e\f"))
    End Sub

    <Fact>
    Public Sub DateHelpers_BuildDates()
        Assert.Equal(New Date(2026, 12, 16), CUtils.ResetTimeDate(New Date(2026, 12, 16, 10, 30, 5)))
        ' The season starts on the 1 October given as the pattern; 2023-03-10 falls before that
        ' day, so it belongs to the season that began in 2022, while 2023-10-01 itself starts a
        ' new one.
        Assert.Equal(New Date(2022, 10, 1), CUtils.GetChangeSeasonAt(New Date(2023, 3, 10), New Date(2000, 10, 1)))
        Assert.Equal(New Date(2023, 10, 1), CUtils.GetChangeSeasonAt(New Date(2023, 10, 1), New Date(2000, 10, 1)))
        Assert.Equal(New Date(2022, 1, 1), CUtils.GetDateFromWord(&H2C, &H21))
        ' Two zero bytes give Date.MinValue instead of an error.
        Assert.Equal(Date.MinValue, CUtils.GetDateFromWord(0, 0))
    End Sub

    <Fact>
    Public Sub ConvertTMTCTimeStampToDate2_CountsYearsFrom2000()
        Dim ts As New SEUTILS.t_TIMESTAMP With {.Year = 23, .Month = 5, .Day = 6, .Hour = 7, .Minute = 8, .Second = 9}
        Dim value As Date
        ' Year 23 counts from 2000 and becomes 2023.
        Assert.True(CUtils.ConvertTMTCTimeStampToDate2(ts, value))
        Assert.Equal(New Date(2023, 5, 6, 7, 8, 9), value)

        ts.Day = 0
        ' Day 0 still returns True but gives Date.MinValue, while month 13 returns False.
        Assert.True(CUtils.ConvertTMTCTimeStampToDate2(ts, value))
        Assert.Equal(Date.MinValue, value)

        ts = New SEUTILS.t_TIMESTAMP With {.Year = 23, .Month = 13, .Day = 1}
        Assert.False(CUtils.ConvertTMTCTimeStampToDate2(ts, value))
    End Sub

    <Fact>
    Public Sub GetHCAFwAsVersionObjectByInstallationDataString_ReadsLeadingVersion()
        Assert.Equal(New Version(1, 2, 3), CUtils.GetHCAFwAsVersionObjectByInstallationDataString("1.2.3 build 7"))
        Assert.Null(CUtils.GetHCAFwAsVersionObjectByInstallationDataString(""))
        ' The parts are compared as numbers, so 10 is read as ten; a two-part string gives
        ' Nothing.
        Assert.Equal(New Version(1, 10, 2), CUtils.GetHCAFwAsVersionObjectByInstallationDataString("1.10.2"))
        Assert.Null(CUtils.GetHCAFwAsVersionObjectByInstallationDataString("1.2"))
    End Sub

    <Fact>
    Public Sub CsvFile_SavedTableLoadsBack()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim file As String = Path.Combine(dir, "sub", "table.csv")
        Try
            Dim table As New DataTable
            table.Columns.Add("Id")
            table.Columns.Add("Unit").Caption = "Unità"
            table.Rows.Add("1", "m³")
            table.Rows.Add("2", "kWh")
            Assert.True(CUtils.SaveDataTableToCSVFile(table, file, ";"c))
            table.Rows.RemoveAt(1)
            Assert.True(CUtils.SaveDataTableToCSVFile(table, file, ";"c))

            Dim loaded As New DataTable
            Assert.True(CUtils.LoadCSVFileToDataTable(file, loaded, ";"c))
            Assert.Equal("Unità", loaded.Columns(1).ColumnName)
            Assert.Equal(1, loaded.Rows.Count)
            Assert.Equal("mc", loaded.Rows(0)(1))
        Finally
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

End Class
