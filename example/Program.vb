Imports MELSAVEL

''' <summary>
''' Legge un telegramma wM-Bus dalla riga di comando e ne stampa intestazione e letture.
''' Uso: Example.exe [--ss2] HEX [AESKEY]
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when the argument count is wrong, 1 when reading the measures fails and 0
    ''' otherwise; readings are printed before the result is checked, so a failing telegram can
    ''' still print a partial list.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' The flag is recognised only as the first argument; dropping it leaves the telegram hex
        ' at index 0 in both modes.
        Dim ss2 As Boolean = args.Length > 0 AndAlso args(0) = "--ss2"
        If ss2 Then args = args.Skip(1).ToArray()
        ' Counted after the flag is removed, so "--ss2 HEX KEY" leaves two arguments and passes.
        If args.Length < 1 OrElse args.Length > 2 Then
            Console.Error.WriteLine("Uso: Example.exe [--ss2] HEX [AESKEY]")
            Return 2
        End If

        ' A missing key is passed as an empty string, and today's date is the reference date for
        ' the packet.
        Dim packet As New CMBusPacket(args(0), If(args.Length = 2, args(1), ""), Date.Today)
        Console.WriteLine("Serial:     " & CUtils.ByteArrayToHexString(packet.A_Field))
        Console.WriteLine("M:          " & CUtils.ByteArrayToHexString(packet.M_Field))
        Console.WriteLine("Version:    " & packet.GenerationField)
        Console.WriteLine("Medium:     " & packet.MediumField.ToString())
        Console.WriteLine("CI:         " & packet.CI_Field.ToString())
        Console.WriteLine("Access nr:  " & packet.Count)
        Console.WriteLine("Status:     " & CUtils.Int16ToHexString(packet.Status))
        Console.WriteLine("Encryption: " & packet.Signature.ToString())
        Console.WriteLine("Telegram:   " & If(packet.IsShortTelegram, "short", "long"))
        ' A model type of -1 is printed as "other" instead of as a number.
        Console.WriteLine("Model:      " & If(packet.GetMBusH_2_O_ModelType = -1, "other", packet.GetMBusH_2_O_ModelType.ToString()))

        Dim result As CMBusPacket.READ_MEASURE_RESULT
        ' The SS2 path gives heat, cold and volume for each date; the other path gives one value
        ' for each date.
        If ss2 Then
            Dim measures As New SortedList(Of Date, CMBusPacket.CMaddalenaSS2Measures)
            result = packet.ReadMeasures(measures, Date.Today)
            For Each m In measures
                Console.WriteLine("{0:yyyy-MM-dd} heat {1} cold {2} volume {3}", m.Key, m.Value.HeatEnergy, m.Value.ColdEnergy, m.Value.TotalVolume)
            Next
            ' The total volume is printed only when it is nonzero.
            If packet.TotalVolume <> 0 Then Console.WriteLine("Total volume: " & packet.TotalVolume)
        Else
            Dim readings As New SortedList(Of Date, Double)
            Dim errMess As String = ""
            ' The error text in errMess is filled by ReadMeasures but not printed here; the
            ' printed message comes from the result code below.
            result = packet.ReadMeasures(readings, True, errMess)
            For Each r In readings
                Console.WriteLine("{0:yyyy-MM-dd} {1}", r.Key, r.Value)
            Next
        End If

        ' The meter error code is printed only when the result is OK.
        If result <> CMBusPacket.READ_MEASURE_RESULT.OK Then
            Console.WriteLine(CMBusPacket.ReadMeasureResultAsString(result))
            Return 1
        End If
        Console.WriteLine("Error code: " & packet.Error_Field.ErrorCode)
        Return 0
    End Function

End Module
