Imports System.Globalization
Imports MELSAVEL
Imports Xunit
Imports SS2List = System.Collections.Generic.SortedList(Of Date, MELSAVEL.CMBusPacket.CMaddalenaSS2Measures)

Public Class CMBusPacketTests

    ''' <summary>
    ''' Fixed reference date for every packet in this class, so the expected month-end dates never
    ''' shift; for the long version-3 FAW telegram the expected error time equals this date's year
    ''' minus 2000, month, day and hour (26, 12, 20, 10).
    ''' </summary>
    Private Shared ReadOnly Effective As New Date(2026, 12, 20, 10, 11, 12)

    ''' <summary>
    ''' Formats each reading as yyyy-MM-dd=value with the invariant culture, so the decimal point is
    ''' "." on any machine; an empty list gives "", and the read result comes back through the ByRef
    ''' parameter.
    ''' </summary>
    Private Shared Function Volumes(packet As CMBusPacket, ByRef result As CMBusPacket.READ_MEASURE_RESULT, Optional ByRef errMess As String = "") As String
        Dim list As New SortedList(Of Date, Double)
        result = packet.ReadMeasures(list, True, errMess)
        Return String.Join(" ", list.Select(Function(kv) kv.Key.ToString("yyyy-MM-dd") & "=" & kv.Value.ToString(CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Each SS2 entry is written as date=heat/cold/volume, so one string checks all three values on
    ''' every date.
    ''' </summary>
    Private Shared Function Ss2(list As SS2List) As String
        Return String.Join(" ", list.Select(Function(kv) String.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd}={1}/{2}/{3}", kv.Key, kv.Value.HeatEnergy, kv.Value.ColdEnergy, kv.Value.TotalVolume)))
    End Function

    ''' <summary>
    ''' Only year, month, day and hour of the error timestamp are compared; minute and second are
    ''' not checked.
    ''' </summary>
    Private Shared Sub AssertErrorTime(packet As CMBusPacket, code As Byte, year As Byte, month As Byte, day As Byte, hour As Byte)
        Assert.Equal(code, packet.Error_Field.ErrorCode)
        Assert.Equal({year, month, day, hour}, {packet.Error_Field.stTime.Year, packet.Error_Field.stTime.Month, packet.Error_Field.stTime.Day, packet.Error_Field.stTime.Hour})
    End Sub

    <Fact>
    Public Sub Header_ShortCI7A()
        ' Short CI 7A header with no encryption, so there are zero bytes to decrypt.
        Dim p As New CMBusPacket(FawShort, "", Effective)
        Assert.Equal(&H20, p.L_Field)
        Assert.Equal(&H44, p.C_Field)
        Assert.Equal(New Byte() {&HC5, &H14}, p.M_Field)
        Assert.Equal(New Byte() {&H12, &H34, &H56, &H78}, p.A_Field)
        Assert.Equal(3, p.GenerationField)
        Assert.Equal(CMBusPacket.DEVICE_TYPE_IDENTIFICATION.WATER_METER, p.MediumField)
        Assert.Equal(CMBusPacket.CI_FIELD_TYPE.CI_7A, p.CI_Field)
        Assert.Equal(1, p.Count)
        Assert.Equal(&H20, p.Status)
        Assert.Equal(CMBusPacket.ENCRIPTION_TYPE.NO_ENCRIPTION, p.Signature)
        Assert.Equal(0, p.NumberOfBlockOfBytesToDecription)
        Assert.True(p.IsShortTelegram)
        Assert.Equal(CMBusPacket.MBUS_H_2_O_MODEL_TYPE.MBUS_FAW, p.GetMBusH_2_O_ModelType)
        ' The model type follows the manufacturer bytes: a different M field gives -1, which is
        ' compared as an Integer.
        Assert.Equal(CMBusPacket.MBUS_H_2_O_MODEL_TYPE.MBUS_RADIOEVO, New CMBusPacket(EvoShort, "", Effective).GetMBusH_2_O_ModelType)
        Assert.Equal(-1, CInt(New CMBusPacket(FawShort.Replace("44C514", "44B409"), "", Effective).GetMBusH_2_O_ModelType))
    End Sub

    <Fact>
    Public Sub Header_LongCI72_ReadsEightBytesFurther()
        Dim p As New CMBusPacket(Ss2LongCi72Aes, AesKey, Effective)
        Assert.Equal(CMBusPacket.CI_FIELD_TYPE.CI_72, p.CI_Field)
        Assert.Equal(&H15, p.Count)
        Assert.Equal(0, p.Status)
        Assert.Equal(CMBusPacket.ENCRIPTION_TYPE.AES_128, p.Signature)
        ' 48 bytes is three 16-byte AES blocks, the size CBC without padding needs.
        Assert.Equal(48, p.NumberOfBlockOfBytesToDecription)
        Assert.False(p.IsShortTelegram)
        Assert.Equal(CMBusPacket.DEVICE_TYPE_IDENTIFICATION.HEAT_METER, p.MediumField)
    End Sub

    <Fact>
    Public Sub Header_SsRrS3Tail_GivesTypologyCountAndLength()
        Dim heat As New CMBusPacket(S3Heat, "", Effective)
        Assert.Equal(5, heat.SS_RR_S3_Type)
        Assert.Equal(CMBusPacket.SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT, heat.SS_RR_S3_TelegramTypology)
        Assert.Equal(2, heat.SS_RR_S3_TotalAmountOfTelegrams)
        Assert.Equal(2, heat.GenerationField)
        Assert.False(heat.IsShortTelegram)
        ' Replacing only the last two bytes of the telegram flips it to short, so the short/long
        ' flag for these telegrams comes from the tail.
        Assert.True(New CMBusPacket(S3Heat.Substring(0, S3Heat.Length - 4) & "0021", "", Effective).IsShortTelegram)
        Assert.Equal(CMBusPacket.SS_RR_S3_TELEGRAM_TYPOLOGY.COLD, New CMBusPacket(S3Cold, "", Effective).SS_RR_S3_TelegramTypology)
        Assert.Equal(0, New CMBusPacket(Ss2Long, "", Effective).SS_RR_S3_Type)
        Assert.Equal(5, New CMBusPacket(S3Heat.ToLower(), "", Effective).SS_RR_S3_Type)
    End Sub

    <Fact>
    Public Sub ReadMeasures_FawLongVersion3_ReadsMonthEndsOwnDateAndCurrentReading()
        Dim p As New CMBusPacket(FawLong, "", Effective)
        Dim result As CMBusPacket.READ_MEASURE_RESULT
        Dim text = Volumes(p, result)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, result)
        ' Fifteen month ends from 2025-09-30 to 2026-11-30, then the current reading on its own
        ' date, 2026-12-16: 16 entries in all.
        Assert.StartsWith("2025-09-30=85 2025-10-31=86 ", text)
        Assert.EndsWith(" 2026-02-28=90 2026-03-31=91 2026-04-30=92 2026-05-31=93 2026-06-30=94 2026-07-31=95 2026-08-31=96 2026-09-30=97 2026-10-31=98 2026-11-30=99 2026-12-16=123.456", text)
        Assert.Equal(16, text.Split(" "c).Length)
        AssertErrorTime(p, 4, 26, 12, 20, 10)
    End Sub

    <Fact>
    Public Sub ReadMeasures_FawLongVersion2_CountsFromEffectiveDate()
        ' With the reference date 2027-03-05, the last month end is 2027-02-28, and counting back
        ' gives 15 entries starting at 2025-12-31, with no current reading.
        Dim p As New CMBusPacket(FawLongGen2, "", New Date(2027, 3, 5))
        Dim result As CMBusPacket.READ_MEASURE_RESULT
        Dim text = Volumes(p, result)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, result)
        Assert.StartsWith("2025-12-31=85 ", text)
        Assert.EndsWith(" 2027-01-31=98 2027-02-28=99", text)
        Assert.Equal(15, text.Split(" "c).Length)
        Assert.Equal(0, p.Error_Field.ErrorCode)
        ' Cutting the telegram to 200 hex characters (100 bytes) makes the read fail with
        ' EXCEPTION and leaves the list empty.
        Assert.Equal("", Volumes(New CMBusPacket(FawLongGen2.Substring(0, 200), "", Effective), result))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, result)
    End Sub

    <Theory>
    <InlineData(FawShort, "2026-12-16=54.321", 2)>
    <InlineData(EvoShort, "2026-11-30=6.666 2026-12-16=7.777", 1)>
    <InlineData("2044C5147856341203077A012000002F2F046D1EAA503C041331D4000000000002", "2026-12-16=54.321", 2)>
    Public Sub ReadMeasures_FawAndRadioEvoShort_ReadCurrentValueAndError(hex As String, expected As String, code As Byte)
        ' Short telegrams carry only the current value dated 2026-12-16, plus the previous month
        ' end for RadioEvo; the error time has hour 0 because it comes from that date.
        Dim p As New CMBusPacket(hex, "", Effective)
        Dim result As CMBusPacket.READ_MEASURE_RESULT
        Assert.Equal(expected, Volumes(p, result))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, result)
        AssertErrorTime(p, code, 26, 12, 16, 0)
    End Sub

    <Fact>
    Public Sub ReadMeasures_RadioEvoLong_ReadsMonthEndRecords()
        Dim result As CMBusPacket.READ_MEASURE_RESULT
        Assert.Equal("2026-07-31=4 2026-08-31=5 2026-09-30=6 2026-10-31=7 2026-11-30=8 2026-12-16=9",
                     Volumes(New CMBusPacket(EvoLong, "", Effective), result))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, result)
    End Sub

    <Fact>
    Public Sub ReadMeasures_RadioEvoBlockWithout2F_IsFormatError()
        Dim result As CMBusPacket.READ_MEASURE_RESULT
        ' A RadioEvo block that does not open with 2F 2F is rejected as a format error and adds
        ' nothing.
        Assert.Equal("", Volumes(New CMBusPacket(EvoBad, "", Effective), result))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM, result)
    End Sub

    <Fact>
    Public Sub ReadMeasuresSS2_LongThenFollowUp_FillsHeatAndColdOnSameDates()
        Dim list As New SS2List
        Dim p As New CMBusPacket(Ss2Long, "", Effective)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, p.ReadMeasures(list, Effective))
        ' The long SS2 telegram fills only heat; volume stays 0 in the list and is exposed through
        ' TotalVolume instead.
        Assert.Equal("2026-09-30=1200/0/0 2026-10-31=1300/0/0 2026-11-30=1400/0/0 2026-12-16=1500/0/0", Ss2(list))
        Assert.Equal(98.765, p.TotalVolume)
        Assert.Equal(New Date(2026, 12, 16), p.ReadingDate)
        ' The follow-up reuses the same list: it sets cold on existing dates and keeps heat, and
        ' 2026-09-30 keeps cold 0 because the follow-up has no entry for that date.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(Ss2ColdFollowup, "", Effective).ReadMeasures(list, Effective))
        Assert.Equal("2026-09-30=1200/0/0 2026-10-31=1300/200/0 2026-11-30=1400/250/0 2026-12-16=1500/300/0", Ss2(list))
        ' Changing the byte before FD 17 in the long telegram makes the SS2 read fail with
        ' EXCEPTION.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, New CMBusPacket(Ss2Long.Replace("01FD17", "02FD17"), "", Effective).ReadMeasures(New SS2List, Effective))
    End Sub

    <Fact>
    Public Sub ReadMeasuresSS2_FollowUpAlone_DatesFromRemoteReadingDate()
        Dim list As New SS2List
        ' Read alone, the follow-up dates its entries from the date passed to ReadMeasures, and
        ' heat stays 0.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(Ss2ColdFollowup, "", Effective).ReadMeasures(list, New Date(2026, 12, 16)))
        Assert.Equal("2026-10-31=0/200/0 2026-11-30=0/250/0 2026-12-16=0/300/0", Ss2(list))
    End Sub

    <Fact>
    Public Sub ReadMeasuresSS2_ShortCI7A_ReadsHeatColdVolumeAndError()
        Dim list As New SS2List
        Dim p As New CMBusPacket(Ss2Short, "", Effective)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, p.ReadMeasures(list, Effective))
        Assert.Equal("2026-12-16=2500/450/4.321", Ss2(list))
        AssertErrorTime(p, 3, 26, 12, 16, 0)
        list.Clear()
        ' Changing one byte in each energy record changes their scaling, so the values are not
        ' whole numbers and are compared to five decimals.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(Ss2Short.Replace("0406C4", "040EC4").Replace("841006", "84100F"), "", Effective).ReadMeasures(list, Effective))
        Assert.Equal(694.44425, list.Values(0).HeatEnergy, 5)
        Assert.Equal(1249.99965, list.Values(0).ColdEnergy, 5)
    End Sub

    <Fact>
    Public Sub ReadMeasuresSS2_SsRrS3HeatThenCold_ShareDates()
        Dim list As New SS2List
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(S3Heat, "", Effective).ReadMeasures(list, Effective))
        ' The S3 heat and cold telegrams fill the same four dates; cold is absent on 2026-09-30,
        ' as in the SS2 follow-up.
        Assert.Equal("2026-09-30=2800/0/0 2026-10-31=2900/0/0 2026-11-30=3000/0/0 2026-12-16=3100/0/0", Ss2(list))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(S3Cold, "", Effective).ReadMeasures(list, Effective))
        Assert.Equal("2026-09-30=2800/0/0 2026-10-31=2900/390/0 2026-11-30=3000/400/0 2026-12-16=3100/410/0", Ss2(list))
    End Sub

    <Fact>
    Public Sub ExtractLastFifteenMonthsFromFAWLongTelegram_ReadsBlock()
        Dim p As New CMBusPacket(FawLong, "", Effective)
        ' Skips the first 30 hex characters (15 header bytes), so the block starts at the data
        ' records.
        Dim block As Byte() = CUtils.HexStringToByteArray(FawLong.Substring(30))
        Dim list As New SortedList(Of Date, Double)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, p.ExtractLastFifteenMonthsFromFAWLongTelegram(block, True, list))
        Assert.Equal(16, list.Count)
        Assert.Equal(123.456, list(New Date(2026, 12, 16)))
        Assert.Equal(4, p.Error_Field.ErrorCode)
        ' A block cut to 100 bytes makes the extraction fail with EXCEPTION.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, p.ExtractLastFifteenMonthsFromFAWLongTelegram(block.Take(100).ToArray(), True, New SortedList(Of Date, Double)))
    End Sub

    <Fact>
    Public Sub ReadMeasureResultAsString_GivesMessageForEachCode()
        Assert.Equal("Formato del telegramma non valido!", CMBusPacket.ReadMeasureResultAsString(CMBusPacket.READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM))
        Assert.Equal("Errore di decriptazione!", CMBusPacket.ReadMeasureResultAsString(CMBusPacket.READ_MEASURE_RESULT.ERROR_DECRYPT))
        Assert.Equal("Valore criptato. Chiave AES specificata non valida!", CMBusPacket.ReadMeasureResultAsString(CMBusPacket.READ_MEASURE_RESULT.INVALID_KEY))
        Assert.Equal("Eccezione generica!", CMBusPacket.ReadMeasureResultAsString(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION))
        ' OK has no message of its own and falls back to the generic exception text.
        Assert.Equal("Eccezione generica!", CMBusPacket.ReadMeasureResultAsString(CMBusPacket.READ_MEASURE_RESULT.OK))
    End Sub

End Class
