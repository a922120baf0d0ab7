Imports MELSAVEL
Imports Xunit
Imports SS2List = System.Collections.Generic.SortedList(Of Date, MELSAVEL.CMBusPacket.CMaddalenaSS2Measures)

Public Class EncryptedTelegramTests

    ''' <summary>
    ''' Midnight reference date; each encrypted result is compared only with its plain twin read
    ''' under the same date.
    ''' </summary>
    Private Shared ReadOnly Effective As New Date(2026, 12, 20)

    <Theory>
    <InlineData(FawLongAes, FawLong)>
    <InlineData(EvoLongAes, EvoLong)>
    <InlineData(EvoShortAes, EvoShort)>
    Public Sub ReadMeasures_Aes_GivesReadingsOfPlainTwin(aes As String, plain As String)
        Dim decrypted As New SortedList(Of Date, Double)
        Dim expected As New SortedList(Of Date, Double)
        ' With the right key, each encrypted telegram must yield exactly the sorted list of its
        ' unencrypted twin.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(aes, AesKey, Effective).ReadMeasures(decrypted, True, ""))
        Call New CMBusPacket(plain, "", Effective).ReadMeasures(expected, True, "")
        ' The plain read's result is not checked, so NotEmpty stops two empty lists from passing
        ' as equal.
        Assert.NotEmpty(decrypted)
        Assert.Equal(expected, decrypted)
    End Sub

    <Theory>
    <InlineData(Ss2ShortAes, Ss2Short)>
    <InlineData(Ss2LongCi72Aes, Ss2Long)>
    Public Sub ReadMeasuresSS2_Aes_GivesReadingsOfPlainTwin(aes As String, plain As String)
        Dim decrypted As New SS2List
        Dim expected As New SS2List
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.OK, New CMBusPacket(aes, AesKey, Effective).ReadMeasures(decrypted, Effective))
        Call New CMBusPacket(plain, "", Effective).ReadMeasures(expected, Effective)
        Assert.NotEmpty(decrypted)
        Assert.Equal(expected.Keys, decrypted.Keys)
        ' The measures are compared as heat/cold/volume number triples instead of as objects.
        Assert.Equal(expected.Values.Select(Function(m) {m.HeatEnergy, m.ColdEnergy, m.TotalVolume}), decrypted.Values.Select(Function(m) {m.HeatEnergy, m.ColdEnergy, m.TotalVolume}))
    End Sub

    <Fact>
    Public Sub ReadMeasures_Aes_KeyFaults()
        Dim errMess As String = ""
        Dim list As New SortedList(Of Date, Double)
        ' An empty key gives INVALID_KEY, a wrong key gives ERROR_DECRYPT and adds nothing, and a
        ' non-hex key gives EXCEPTION with errMess filled in.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.INVALID_KEY, New CMBusPacket(FawLongAes, "", Effective).ReadMeasures(list, True, errMess))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.ERROR_DECRYPT, New CMBusPacket(FawLongAes, AesKey.Replace("0F", "FF"), Effective).ReadMeasures(list, True, errMess))
        Assert.Empty(list)
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, New CMBusPacket(FawLongAes, "not a hex key", Effective).ReadMeasures(list, True, errMess))
        Assert.NotEmpty(errMess)
    End Sub

    <Fact>
    Public Sub ReadMeasuresSS2_Aes_KeyFaults()
        Dim list As New SS2List
        ' The SS2 reader maps key faults to the same three results, and none of them adds to the
        ' list.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.INVALID_KEY, New CMBusPacket(Ss2LongCi72Aes, "", Effective).ReadMeasures(list, Effective))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.ERROR_DECRYPT, New CMBusPacket(Ss2ShortAes, AesKey.Replace("0F", "FF"), Effective).ReadMeasures(list, Effective))
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, New CMBusPacket(Ss2ShortAes, "zz", Effective).ReadMeasures(list, Effective))
        Assert.Empty(list)
        ' The SS2 long telegram with 02 in place of the 01 that opens its error record.
        Assert.Equal(CMBusPacket.READ_MEASURE_RESULT.EXCEPTION, New CMBusPacket(Ss2LongCi72AesBadErrorRecord, AesKey, Effective).ReadMeasures(list, Effective))
    End Sub

End Class
