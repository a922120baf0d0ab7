' Parses one wireless M-Bus telegram, given as hex text, into dated meter readings. The
' constructor splits the text into per-byte strings, reads the link-layer fields and the CI
' header, and decides three things: the encryption mode, the encrypted byte count and whether the
' telegram is short. One of the two ReadMeasures overloads then takes either the plaintext from
' byte 15 (23 after a long header) or the output of WMBUSDecrypt.decryptBlock. It hands that block
' to parsers that key volumes, or heat and cold energies, by reading date and by month-end. The
' parsers also store the device error code with a timestamp in m_Error_Field, and both overloads
' read byte buffers that Dispose clears, so they must run before Dispose.
Imports System.Runtime.Remoting.Metadata.W3cXsd2001
Imports CSeCommons.CDevice
Imports SEUTILS
Imports MaddalenaAmr
Public Class CMBusPacket
    Implements IDisposable

    Public Shared MBUS_BMT_IDENTIFICATOR_BYTES As Byte() = {&HB4, &H9}
    ''' <summary>
    ''' Held in wire order, matching the check in GetMBusH_2_O_ModelType that byte 2 is C5 and byte
    ''' 3 is 14.
    ''' </summary>
    Public Shared MBUS_FAW_IDENTIFICATOR_BYTES As Byte() = {&HC5, &H14}
    ''' <summary>
    ''' This constant is stored in the opposite byte order to the wire bytes 2 and 3, which is why
    ''' the RadioEVO checks compare element 1 with byte 2.
    ''' </summary>
    Public Shared MBUS_MAD_EVO_IDENTIFICATOR_BYTE As Byte() = {&H34, &H24}

    ''' <summary>
    ''' Equal in value to CI_FIELD_TYPE.CI_73 and CI_72, the CI values that GetOffsetDisplacement
    ''' gives an 8-byte header.
    ''' </summary>
    Public Shared MBUS_MADDALENA_TELEGRAM_COMPACT As Byte = &H73
    Public Shared MBUS_MADDALENA_TELEGRAM_COMPLETE As Byte = &H72
    ''' <summary>
    ''' Every failure code is negative and OK is zero. The value -40 of ERROR_FORMAT_TELEGRAM is
    ''' also the number ReadMeasures looks for as the last consumption value.
    ''' </summary>
    Public Enum READ_MEASURE_RESULT As Integer
        OK = 0
        INVALID_KEY = -10
        ERROR_DECRYPT = -20
        ERROR_FORMAT_TELEGRAM = -40
        EXCEPTION = -30
    End Enum

    Public Enum MBUS_H_2_O_MODEL_TYPE
        MBUS_FAW
        MBUS_RADIOEVO
    End Enum

    Public Enum SS_RR_S3_TELEGRAM_TYPOLOGY As Integer
        HEAT = &H1
        COLD = &H2
        IE1 = &H3
        IE2 = &H4
        IE3 = &H5
    End Enum

    ''' <summary>
    ''' Judges the model from m_Header_M_Field, the wire bytes 2 and 3, which ReadMeasures never
    ''' overwrites. The answer therefore stays the same after decryption even when M_Field has
    ''' changed.
    ''' </summary>
    Public ReadOnly Property GetMBusH_2_O_ModelType As MBUS_H_2_O_MODEL_TYPE
        Get
            If m_Header_M_Field(1) = &H14 And m_Header_M_Field(0) = &HC5 Then
                Return MBUS_H_2_O_MODEL_TYPE.MBUS_FAW
            ElseIf m_Header_M_Field(1) = &H34 And m_Header_M_Field(0) = &H24 Then
                Return MBUS_H_2_O_MODEL_TYPE.MBUS_RADIOEVO
            End If
            ' Any other byte pair gives -1 cast to the enum, which is none of its members, so
            ' callers comparing against MBUS_FAW or MBUS_RADIOEVO match neither.
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Set by the constructor from status bit 0x20 and, when the tail descriptor is present, from
    ''' tail byte 9; it selects between the short and long parsers.
    ''' </summary>
    Public ReadOnly Property IsShortTelegram As Boolean
        Get
            Return m_ShortTelegram
        End Get
    End Property

    ''' <summary>
    ''' Maps a result code to an Italian user message. Codes without a case, OK and EXCEPTION
    ''' included, get the generic-exception text.
    ''' </summary>
    Public Shared Function ReadMeasureResultAsString(ByVal e As CMBusPacket.READ_MEASURE_RESULT) As String
        Select Case e
            Case CMBusPacket.READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                Return "Formato del telegramma non valido!"
            Case CMBusPacket.READ_MEASURE_RESULT.ERROR_DECRYPT
                Return "Errore di decriptazione!"
            Case CMBusPacket.READ_MEASURE_RESULT.INVALID_KEY
                Return "Valore criptato. Chiave AES specificata non valida!"
        End Select
        Return "Eccezione generica!"
    End Function

    ''' <summary>
    ''' GetOffsetDisplacement splits these into an 8-byte long header (6B, 72, 73) and no extra
    ''' header (6A, 7A, 7B). Any other CI byte is kept as it is and also gets no offset.
    ''' </summary>
    Enum CI_FIELD_TYPE As Byte
        CI_6B = &H6B
        CI_72 = &H72
        CI_73 = &H73
        CI_6A = &H6A
        CI_7A = &H7A
        CI_7B = &H7B
    End Enum

    ''' <summary>
    ''' Decided by the low hex digit of the configuration byte at index 14 (22 after a long header):
    ''' 5 gives AES_128, 6 gives CBC_PSK, and anything else gives NO_ENCRIPTION.
    ''' </summary>
    Public Enum ENCRIPTION_TYPE As Byte
        AES_128 = &H5
        CBC_PSK = &H6
        NO_ENCRIPTION = &H0
    End Enum

    ''' <summary>
    ''' Raw VIF byte values that MeasureAsStringToDouble scales. A VIF byte outside this list is
    ''' still cast to the type and takes the Case Else path.
    ''' </summary>
    Public Enum MBUS_VIF_EUM As Byte
        MQ = &H1
        L = &H13
        DL = &H14
        HL = &H15
        KWH_0_1 = &H5
        MWH_0_001 = &H6
        MWH_0_01 = &H7
        MWH_0_1 = &H0
        GJ_0_001 = &HE
        GJ_0_01 = &HF
        GJ_0_1 = &H8
    End Enum

    ''' <summary>
    ''' Type of the byte at wire index 9. It is stored unchecked, so values outside the list are
    ''' kept as raw numbers and passed on to decryptBlock.
    ''' </summary>
    Enum DEVICE_TYPE_IDENTIFICATION As Byte
        HEAT_METER = &H4
        WARM_WATER_METER = &H6
        WATER_METER = &H7
        OIL_METER = &H1
        ELECTRICITY_METER = &H2
        STEAM_METER = &H5
        HEAT_COST_ALLOCATOR = &H8
        OTHER = &H0
        COMPRESSED_AIR = &H9
        COOLING_METER_OUTLET = &HA
        COOLING_METER_INLET = &HB
        HEAT_METER_INLET = &HC
        COMBINED_HEAT_COOLING_METER = &HD
    End Enum

    ''' <summary>
    ''' Wire byte 0. The constructor uses it once to locate the last 11 bytes of the telegram, so
    ''' setting it later does not repeat that search.
    ''' </summary>
    Public Property L_Field() As Byte
        Get
            Return m_L_Field
        End Get
        Set(value As Byte)
            m_L_Field = value
        End Set
    End Property

    Public Property C_Field() As Byte
        Get
            Return m_C_Field
        End Get
        Set(value As Byte)
            m_C_Field = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live array, so the overwrite of both bytes in ReadMeasures after a long header
    ''' is visible to callers and to the model check in
    ''' ConvertValueOfMeasureFromFAWorRadioEVO_FieldPacket.
    ''' </summary>
    Public ReadOnly Property M_Field() As Byte()
        Get
            Return m_M_Field
        End Get
    End Property

    ''' <summary>
    ''' Holds wire bytes 7, 6, 5 and 4 in that order, so the little-endian address on the wire comes
    ''' out most significant byte first.
    ''' </summary>
    Public ReadOnly Property A_Field() As Byte()
        Get
            Return m_A_Field
        End Get
    End Property

    ''' <summary>
    ''' Wire byte 8, replaced by tail byte 5 when the 03 FD 0C 05 descriptor is present.
    ''' ExtractLastFifteenMonthsFromFAWLongTelegram reads dates from the payload only when this
    ''' value is 3 or more.
    ''' </summary>
    Public ReadOnly Property GenerationField As Byte
        Get
            Return m_GenerationField
        End Get
    End Property

    Public ReadOnly Property MediumField() As DEVICE_TYPE_IDENTIFICATION
        Get
            Return m_MediumField
        End Get
    End Property

    ''' <summary>
    ''' Setting this later changes the offset GetOffsetDisplacement gives the block readers. The
    ''' count, status and configuration already parsed by the constructor keep their original
    ''' offsets.
    ''' </summary>
    Public Property CI_Field() As CI_FIELD_TYPE
        Get
            Return m_CI_Field
        End Get
        Set(value As CI_FIELD_TYPE)
            m_CI_Field = value
        End Set
    End Property

    ''' <summary>
    ''' Wire byte 11, or 19 after a long header; it is passed to decryptBlock together with the
    ''' address, M field, generation and medium.
    ''' </summary>
    Public Property Count() As Byte
        Get
            Return m_Count
        End Get
        Set(value As Byte)
            m_Count = value
        End Set
    End Property

    ''' <summary>
    ''' Wire byte 12, or 20 after a long header. Its two low bits choose heat, cold or continuation
    ''' handling in the SS2 history parser.
    ''' </summary>
    Public Property Status() As Byte
        Get
            Return m_Status
        End Get
        Set(value As Byte)
            m_Status = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by the parsers as a side effect of ReadMeasures: the device error byte always, plus a
    ''' timestamp with a two-digit year when that byte is non-zero.
    ''' </summary>
    Public ReadOnly Property Error_Field() As CSeCommons.CDevice.t_FAILURE
        Get
            Return m_Error_Field
        End Get
    End Property

    ''' <summary>
    ''' ReadMeasures reads this to choose the plaintext or AES path. The constructor sets it before
    ''' computing the encrypted byte count, which depends on it; setting it afterwards does not
    ''' recompute that count.
    ''' </summary>
    Public Property Signature() As ENCRIPTION_TYPE
        Get
            Return m_Signature
        End Get
        Set(value As ENCRIPTION_TYPE)
            m_Signature = value
        End Set
    End Property

    ''' <summary>
    ''' A byte count, not a block count: the high nibble of the configuration byte is kept in place,
    ''' so 0x30 gives 48 bytes, three 16-byte blocks.
    ''' </summary>
    Public Property NumberOfBlockOfBytesToDecription() As UShort
        Get
            Return m_NumberOfBlockOfBytesToDecrypt
        End Get
        Set(value As UInt16)
            m_NumberOfBlockOfBytesToDecrypt = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the SS2 long parsers when a volume record with a plain VIF is found; it stays
    ''' 0.0 otherwise.
    ''' </summary>
    Public ReadOnly Property TotalVolume As Double
        Get
            Return m_TotalVolume
        End Get
    End Property

    ''' <summary>
    ''' Set together with TotalVolume in the SS2 long parsers; otherwise it keeps the default Date
    ''' value.
    ''' </summary>
    Public ReadOnly Property ReadingDate As Date
        Get
            Return m_ReadingDate
        End Get
    End Property

    ''' <summary>
    ''' Meaningful only when the tail descriptor was found. Otherwise it stays zero, which is not a
    ''' member of the enum.
    ''' </summary>
    Public ReadOnly Property SS_RR_S3_TelegramTypology As SS_RR_S3_TELEGRAM_TYPOLOGY
        Get
            Return m_SS_RR_S3_TelegramTypology
        End Get
    End Property

    ''' <summary>
    ''' Holds 5 when the tail descriptor was found, because the constructor parses the same byte it
    ''' has just compared with "05"; otherwise it is 0. The SS2 history parser branches on exactly
    ''' these two values.
    ''' </summary>
    Public ReadOnly Property SS_RR_S3_Type As Integer
        Get
            Return m_SS_RR_S3_Type
        End Get
    End Property

    ''' <summary>
    ''' The first hex digit of tail byte 10, read as a decimal digit; it stays 0 when the descriptor
    ''' is absent.
    ''' </summary>
    Public ReadOnly Property SS_RR_S3_TotalAmountOfTelegrams As Integer
        Get
            Return m_SS_RR_S3_TotalAmountOfTelegrams
        End Get
    End Property

    ''' <summary>
    ''' FAW long parsing uses this date as the reading date for generations below 3 and as the error
    ''' timestamp.
    ''' </summary>
    Public ReadOnly Property EffectiveDateOfRemoteReading As Date
        Get
            Return m_EffectiveDateOfRemoteReading
        End Get
    End Property

    ''' <summary>
    ''' Expects an even-length hex string. Any CI other than 7A makes it read index 20, and the tail
    ''' search starts at L minus 10, so a short payload or a length byte below 10 throws here
    ''' instead of returning a code. The AES key is only stored here; it is parsed later in
    ''' ReadMeasures.
    ''' </summary>
    Sub New(payload As String, aESKeyMBUS As String, effectiveDateOfRemoteReading As Date)
        Dim index As Integer = 0
        Dim CI_OffsetDisplacement As UInt16
        Dim tStatus As Byte

        ' Kept as text because GetPacketLenght derives the byte count from the string length.
        m_PacketPayload = payload
        m_PacketMBUSAsByteArray = CUtils.HexStringToByteArray(payload)

        ' ReDim takes an upper bound, so the array has one slot more than the packet has bytes.
        ' That trailing slot stays Nothing and is the stop mark GetNotEncryptBlock relies on.
        ReDim m_PacketMBUSAsStringArray(GetPacketLenght())

        ' Splits the text into two-character groups; for "2C44..." element 0 is "2C" and element 1
        ' is "44".
        For i As Integer = 0 To GetPacketLenght() - 1
            m_PacketMBUSAsStringArray(i) = m_PacketPayload.Substring(index, 2)
            index = index + 2
        Next

        ' A separate array from m_M_Field holding the same wire bytes, so the model checks still
        ' see the link-layer values after ReadMeasures overwrites m_M_Field.
        m_Header_M_Field = {SoapHexBinary.Parse(m_PacketMBUSAsStringArray(2)).Value(0),
                    SoapHexBinary.Parse(m_PacketMBUSAsStringArray(3)).Value(0)}

        m_L_Field = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(0).ToUpper).Value(0)

        m_C_Field = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(1).ToUpper).Value(0)

        m_M_Field = {SoapHexBinary.Parse(m_PacketMBUSAsStringArray(2).ToUpper).Value(0),
                    SoapHexBinary.Parse(m_PacketMBUSAsStringArray(3).ToUpper).Value(0)}

        m_A_Field = {SoapHexBinary.Parse(m_PacketMBUSAsStringArray(7).ToUpper).Value(0),
                    SoapHexBinary.Parse(m_PacketMBUSAsStringArray(6).ToUpper).Value(0),
                    SoapHexBinary.Parse(m_PacketMBUSAsStringArray(5).ToUpper).Value(0),
                    SoapHexBinary.Parse(m_PacketMBUSAsStringArray(4).ToUpper).Value(0)}

        m_GenerationField = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(8).ToUpper).Value(0)

        m_MediumField = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(9).ToUpper).Value(0)

        ' The CI byte must be set before GetOffsetDisplacement runs, because that method reads
        ' m_CI_Field.
        m_CI_Field = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(10).ToUpper).Value(0)

        ' 8 for the long-header CI values and 0 otherwise. Every index below shifts by it, so
        ' count, status and configuration move from 11-14 to 19-22.
        CI_OffsetDisplacement = GetOffsetDisplacement()

        If CI_OffsetDisplacement = 0 Then
            m_Count = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(11).ToUpper).Value(0)

            m_Status = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(12).ToUpper).Value(0)

            ' The encryption type must be stored before the block count, because
            ' GetNumberOfBlockOfBytesToDecrypt returns 0 whenever m_Signature is NO_ENCRIPTION.
            m_Signature = GetEncriptionType(14, False)

            ' The configuration word spans indices 13 and 14: byte 13 carries the byte count in
            ' its high nibble, and byte 14 carries the mode in its low hex digit.
            m_NumberOfBlockOfBytesToDecrypt = GetNumberOfBlockOfBytesToDecrypt(13)

        Else
            m_Count = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(11 + CI_OffsetDisplacement).ToUpper).Value(0)

            m_Status = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(12 + CI_OffsetDisplacement).ToUpper).Value(0)

            m_Signature = GetEncriptionType(14 + CI_OffsetDisplacement, False)

            m_NumberOfBlockOfBytesToDecrypt = GetNumberOfBlockOfBytesToDecrypt(13 + CI_OffsetDisplacement)
        End If

        m_AESKeyMBUS = aESKeyMBUS

        ' CI 7A reads the status at index 12; every other CI reads index 20, where the status sits
        ' after an 8-byte header.
        If CI_Field = CI_FIELD_TYPE.CI_7A Then
            tStatus = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(12).ToUpper).Value(0)
        Else
            tStatus = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(20).ToUpper).Value(0)
        End If
        ' Bit 0x20 of the status marks a short telegram: status 0x20 or 0x24 gives True, 0x04
        ' gives False.
        m_ShortTelegram = (tStatus And &H20) > 0


        ' Eleven slots, since New String(10) takes an upper bound.
        Dim dataBytes As String() = New String(10) {}
        ' L counts the bytes after itself. With a payload of exactly L + 1 bytes, the loop below
        ' copies indices L - 10 to L, the last 11 bytes; with L = 0x44 = 68 that is indices 58 to
        ' 68.
        Dim dataStartIndex As Integer = m_L_Field - 10

        Dim dataIndex As Integer = 0

        ' Length - 2 is the last real byte, because the final slot is the Nothing stop mark.
        For packetIndex As Integer = dataStartIndex To m_PacketMBUSAsStringArray.Length - 2
            dataBytes(dataIndex) = m_PacketMBUSAsStringArray(packetIndex).ToUpper
            dataIndex = dataIndex + 1
        Next

        ' The tail bytes were copied in upper case, so lower-case hex text matches too.
        If dataBytes(0) = "03" AndAlso dataBytes(1) = "FD" AndAlso dataBytes(2) = "0C" AndAlso dataBytes(3) = "05" Then

            ' With the descriptor present, shortness comes from tail byte 9 instead of the status
            ' bit: a zero low nibble means short, so "10" gives True and "11" gives False.
            m_ShortTelegram = (SoapHexBinary.Parse(dataBytes(9).ToUpper).Value(0) And &HF) <= 0

            ' This is always 5 here, because tail byte 3 has just been compared with "05".
            m_SS_RR_S3_Type = SoapHexBinary.Parse(dataBytes(3).ToUpper).Value(0)
            m_SS_RR_S3_Variant = SoapHexBinary.Parse(dataBytes(4).ToUpper).Value(0)
            m_SS_RR_S3_Version = SoapHexBinary.Parse(dataBytes(5).ToUpper).Value(0)

            ' Generation is overwritten with the same byte as the version. This changes the
            ' GenerationField checks and the value passed to decryptBlock.
            m_GenerationField = SoapHexBinary.Parse(dataBytes(5).ToUpper).Value(0)
            ' Only the low nibble is kept: tail byte "25" gives 5 (IE3) and "21" gives 1 (HEAT).
            m_SS_RR_S3_TelegramTypology = SoapHexBinary.Parse(dataBytes(10).ToUpper).Value(0) And &HF

            ' Takes the first hex digit of the same byte as a decimal number, so "25" gives 2. A
            ' letter digit A to F makes CInt throw, and the constructor then fails.
            m_SS_RR_S3_TotalAmountOfTelegrams = CInt(dataBytes(10).Substring(0, 1))

        End If


        m_EffectiveDateOfRemoteReading = effectiveDateOfRemoteReading

    End Sub

    Private m_PacketPayload As String
    Private m_PacketMBUSLenght As UInt16
    Private m_Header_M_Field As Byte()
    Private m_L_Field As Byte
    Private m_C_Field As Byte
    Private m_M_Field As Byte()
    Private m_A_Field As Byte()
    Private m_CI_Field As CI_FIELD_TYPE
    Private m_GenerationField As Byte
    Private m_MediumField As DEVICE_TYPE_IDENTIFICATION
    Private m_Count As Byte
    Private m_Status As Byte
    Private m_Error_Field As CSeCommons.CDevice.t_FAILURE
    Private m_Signature As ENCRIPTION_TYPE
    Private m_NumberOfBlockOfBytesToDecrypt As UInt16
    ''' <summary>
    ''' The per-byte readers index this array directly by wire position.
    ''' </summary>
    Protected m_PacketMBUSAsStringArray As String()
    ''' <summary>
    ''' Holds the same bytes as the string array, without the extra slot. The second ReadMeasures
    ''' overload and the verbose branch of GetEncriptionType read from it.
    ''' </summary>
    Protected m_PacketMBUSAsByteArray As Byte()
    ''' <summary>
    ''' Ciphertext copied by ReadMeasures before decryption and kept until Dispose.
    ''' </summary>
    Protected m_AES_BlockToDecrypt As Byte()
    ''' <summary>
    ''' Plaintext block from index 15 (23 after a long header), set by the unencrypted ReadMeasures
    ''' paths.
    ''' </summary>
    Protected m_NotEncryptBlock As Byte()
    ''' <summary>
    ''' Key as hex text. When it is null or empty, ReadMeasures calls decryptBlock without a key
    ''' list.
    ''' </summary>
    Protected m_AESKeyMBUS As String
    Private m_EffectiveDateOfRemoteReading As Date
    Private m_TotalVolume As Double = 0.0
    Private m_ReadingDate As Date
    ''' <summary>
    ''' Current reading date from the FAW long telegram, read only for generation 3 and above.
    ''' </summary>
    Private m_FawCurrentReadingDate As Date
    Private m_ShortTelegram As Boolean
    ''' <summary>
    ''' Equal in value to ENCRIPTION_TYPE.AES_128.
    ''' </summary>
    Public MADDALENA_ENCRYPTION_CODE As Byte = 5
    ''' <summary>
    ''' ReadMeasures accepts a decrypted block only when its first two bytes equal this value; the
    ''' EVO extractors check the first byte again.
    ''' </summary>
    Public MADDALENA_CORRECT_DECRYPTION_CODE As Byte = 47
    ''' <summary>
    ''' Equals 15 plus the 8-byte header offset, the start GetAESBlockToDecrypt uses after a long
    ''' header.
    ''' </summary>
    Public MADDALENA_INDEX_STARTING_PACKET_ENCRYPTED As UInt16 = 23
    ''' <summary>
    ''' Caps the FAW loop at 15 records and stops the SS3 history loop at its sixteenth record.
    ''' </summary>
    Private Const NUMBER_of_END_MONTHS As Integer = 15
    Private m_SS_RR_S3_Type As Integer
    Private m_SS_RR_S3_Variant As Integer
    Private m_SS_RR_S3_Version As Integer
    Private m_SS_RR_S3_TelegramTypology As SS_RR_S3_TELEGRAM_TYPOLOGY
    Private m_SS_RR_S3_TotalAmountOfTelegrams As Integer

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.m_PacketMBUSAsStringArray = Nothing
            Me.m_PacketMBUSAsByteArray = Nothing
            Me.m_AES_BlockToDecrypt = Nothing
            Me.m_NotEncryptBlock = Nothing
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' No finalizer is declared in this class, so this call matters only for a derived class
        ' that adds one.
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Uses floating division converted to UInt16, so an even-length payload of 60 characters gives
    ''' 30 bytes.
    ''' </summary>
    Public Function GetPacketLenght() As UInt16
        Return m_PacketPayload.Length / 2
    End Function

    ''' <summary>
    ''' The non-verbose branch reads the second character of the stored hex text, which is the low
    ''' nibble. "05" and "25" both give AES_128, "06" gives CBC_PSK, and "00" or "0A" give
    ''' NO_ENCRIPTION.
    ''' </summary>
    Private Function GetEncriptionType(index As UInt16, verbose As Boolean) As ENCRIPTION_TYPE
        Dim hexDigits As Char() = Nothing

        If Not verbose Then
            hexDigits = m_PacketMBUSAsStringArray(index).ToCharArray
        Else
            ' The low nibble is formatted as two digits, so 0x05 gives "05" and hexDigits(1) is
            ' "5", matching the non-verbose branch.
            hexDigits = (m_PacketMBUSAsByteArray(index) And &HF).ToString("X2").ToCharArray
        End If

        If hexDigits(1) = "5" Then
            Return ENCRIPTION_TYPE.AES_128
        ElseIf hexDigits(1) = "6" Then
            Return ENCRIPTION_TYPE.CBC_PSK
        Else
            Return ENCRIPTION_TYPE.NO_ENCRIPTION
        End If
    End Function

    ''' <summary>
    ''' Any CI outside the six listed values leaves displacement at its default of 0. The method is
    ''' called again by the block readers and ReadMeasures, so it always reflects the current
    ''' CI_Field.
    ''' </summary>
    Protected Function GetOffsetDisplacement() As UInt16
        Dim displacement As UInt16

        If m_CI_Field = CI_FIELD_TYPE.CI_6B OrElse m_CI_Field = CI_FIELD_TYPE.CI_72 OrElse m_CI_Field = CI_FIELD_TYPE.CI_73 Then
            displacement = 8
        ElseIf m_CI_Field = CI_FIELD_TYPE.CI_6A OrElse m_CI_Field = CI_FIELD_TYPE.CI_7A OrElse m_CI_Field = CI_FIELD_TYPE.CI_7B Then
            displacement = 0
        End If

        Return displacement
    End Function

    ''' <summary>
    ''' Returns 0 when m_Signature is NO_ENCRIPTION, so the signature must already be set. Otherwise
    ''' it returns the high nibble without shifting: byte 0x25 gives 0x20, which is 32 bytes.
    ''' </summary>
    Protected Function GetNumberOfBlockOfBytesToDecrypt(index As UInt16) As UInt16
        Dim numberOfBlocks As UInt16

        If m_Signature = ENCRIPTION_TYPE.NO_ENCRIPTION Then
            numberOfBlocks = 0
        Else
            numberOfBlocks = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(index)).Value(0) And &HF0
        End If

        Return numberOfBlocks
    End Function

    ''' <summary>
    ''' Copies exactly m_NumberOfBlockOfBytesToDecrypt bytes starting right after the configuration
    ''' word. The first ReDim allocates one extra slot and ReDim Preserve trims it, so a count of 32
    ''' gives a 32-byte array covering indices 15 to 46, or 23 to 54 after a long header.
    ''' </summary>
    Protected Function GetAESBlockToDecrypt() As Byte()
        Dim initialIndex As UInt16
        Dim CI_OffsetDisplacement As UInt16
        Dim aesBlock As Byte()

        ReDim aesBlock(m_NumberOfBlockOfBytesToDecrypt)

        CI_OffsetDisplacement = GetOffsetDisplacement()

        ' Encrypted data starts at byte 15, or 23 with the 8-byte header.
        initialIndex = CI_OffsetDisplacement + 15

        For i As Integer = 0 To m_NumberOfBlockOfBytesToDecrypt - 1
            aesBlock(i) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(initialIndex + i).ToUpper).Value(0)
        Next

        ReDim Preserve aesBlock(m_NumberOfBlockOfBytesToDecrypt - 1)

        Return aesBlock
    End Function

    ''' <summary>
    ''' Copies every byte from index 15 (23 after a long header) up to the Nothing stop mark, and
    ''' never returns Nothing. The array has two more elements than the bytes copied, and those two
    ''' stay 0. For example, a 30-byte packet gives 17 elements with indices 15 to 29 in the first
    ''' 15.
    ''' </summary>
    Protected Function GetNotEncryptBlock() As Byte()
        Dim startPosition As Integer
        Dim notEncryptBlock As Byte()

        startPosition = 15 + GetOffsetDisplacement()

        ReDim notEncryptBlock(m_PacketMBUSAsStringArray.Length - startPosition)

        For i As Integer = 0 To m_PacketMBUSAsStringArray.Length - 1
            If m_PacketMBUSAsStringArray(startPosition + i) Is Nothing Then
                Exit For
            End If
            notEncryptBlock(i) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(startPosition + i).ToUpper).Value(0)
        Next

        Return notEncryptBlock
    End Function

    ''' <summary>
    ''' Replaces ListOfConsumptions with a new list of Double readings keyed by date. Decryption
    ''' failures map to codes: Nothing from decryptBlock gives INVALID_KEY, and wrong check bytes
    ''' give ERROR_DECRYPT. Any thrown exception returns EXCEPTION, with errMess filled only on the
    ''' AES path. IsPacketMBUSAsArrayOfString matters only when a key is supplied.
    ''' </summary>
    Public Overridable Function ReadMeasures(ByRef ListOfConsumptions As SortedList(Of Date, Double),
                                             ByVal IsPacketMBUSAsArrayOfString As Boolean, ByRef errMess As String) As READ_MEASURE_RESULT

        If m_Signature = ENCRIPTION_TYPE.NO_ENCRIPTION Then
            Try
                m_NotEncryptBlock = GetNotEncryptBlock()
                If m_NotEncryptBlock Is Nothing Then
                    Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                End If

                ' The converter builds its own SortedList, so the caller's list is replaced here,
                ' not extended.
                ListOfConsumptions = ConvertValueOfMeasureFromFAWorRadioEVO_FieldPacket(m_NotEncryptBlock)
                If ListOfConsumptions.Count = 0 Then
                    Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                End If
            Catch e As Exception
                Return READ_MEASURE_RESULT.EXCEPTION
            End Try
        ElseIf m_Signature = ENCRIPTION_TYPE.AES_128 Then

            m_AES_BlockToDecrypt = GetAESBlockToDecrypt()

            If m_AES_BlockToDecrypt Is Nothing Then
                Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
            End If

            Dim Result As Byte() = New Byte() {}

            Try
                'Code to Decrypt the block
                Dim mListOfAESKey As List(Of Byte())
                ' Without a key, decryptBlock is called with no key list.
                If String.IsNullOrEmpty(m_AESKeyMBUS) Then
                    ' After a long header, bytes 15 and 16 of the CI header replace the link-layer
                    ' M field before decryption. decryptBlock and the later model check then see
                    ' these inner values, while m_Header_M_Field keeps the wire values.
                    If GetOffsetDisplacement() = 8 Then
                        'Used by Custom Maddalena for radio
                        m_M_Field(0) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(15).ToUpper).Value(0)
                        m_M_Field(1) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(16).ToUpper).Value(0)
                    End If

                    ' decryptBlock receives the address, M field, generation, medium and count
                    ' together with the ciphertext.
                    Result = MaddalenaAmr.WMBUSDecrypt.decryptBlock(A_Field, M_Field, GenerationField, m_MediumField, Count, m_AES_BlockToDecrypt)

                Else
                    mListOfAESKey = New List(Of Byte())
                    If GetOffsetDisplacement() = 8 Then
                        'Used by Custom Maddalena for radio
                        If IsPacketMBUSAsArrayOfString Then
                            m_M_Field(0) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(15).ToUpper).Value(0)
                            m_M_Field(1) = SoapHexBinary.Parse(m_PacketMBUSAsStringArray(16).ToUpper).Value(0)
                        End If
                    End If

                    ' The key text is parsed as hex into a one-entry key list. Invalid hex throws
                    ' here and is reported as EXCEPTION, with its message in errMess.
                    mListOfAESKey.Add(SoapHexBinary.Parse(m_AESKeyMBUS).Value)

                    Result = MaddalenaAmr.WMBUSDecrypt.decryptBlock(A_Field, M_Field, GenerationField, m_MediumField, Count, m_AES_BlockToDecrypt, mListOfAESKey)

                End If

                ' Nothing from decryptBlock is treated as a wrong key. A block whose first two
                ' bytes are not both 47 is treated as a decryption error.
                If Result IsNot Nothing Then
                    If Result(0) = MADDALENA_CORRECT_DECRYPTION_CODE AndAlso Result(1) = MADDALENA_CORRECT_DECRYPTION_CODE Then
                        ListOfConsumptions = ConvertValueOfMeasureFromFAWorRadioEVO_FieldPacket(Result)
                        ' A last value of -40, the numeric value of ERROR_FORMAT_TELEGRAM, is
                        ' reported as a format error; an empty list passes this check.
                        If ListOfConsumptions.Count > 0 AndAlso ListOfConsumptions.Last.Value = -40 Then
                            Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                        End If
                    Else
                        Return READ_MEASURE_RESULT.ERROR_DECRYPT
                    End If
                Else
                    Return READ_MEASURE_RESULT.INVALID_KEY
                End If


            Catch ex As Exception
                errMess = ex.Message
                Return READ_MEASURE_RESULT.EXCEPTION
            End Try

        End If

        Return READ_MEASURE_RESULT.OK
    End Function

    ''' <summary>
    ''' Adds to a list the caller owns instead of replacing it, so the list must exist before the
    ''' call, and successive telegrams from one meter merge into it. remoteReadingDate is the
    ''' fallback date for continuation telegrams. Unlike the other overload, the M field bytes come
    ''' from the byte array, the long-header overwrite happens with or without a key, and no message
    ''' text is returned.
    ''' </summary>
    Public Function ReadMeasures(ByRef ListOfConsumptions As SortedList(Of Date, CMaddalenaSS2Measures), remoteReadingDate As Date) As READ_MEASURE_RESULT

        If m_Signature = ENCRIPTION_TYPE.NO_ENCRIPTION Then
            Try
                m_NotEncryptBlock = GetNotEncryptBlock()
                If m_NotEncryptBlock Is Nothing Then
                    Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                End If

                ' The empty-list test comes before the converter's own code, so an empty list is
                ' reported as ERROR_FORMAT_TELEGRAM even when conversion returned EXCEPTION.
                Dim convertResult = ConvertValueOfMeasureFromSS2WMBUSFieldPacket(m_NotEncryptBlock, ListOfConsumptions, remoteReadingDate)
                If ListOfConsumptions.Count = 0 Then
                    Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
                End If
                If convertResult <> READ_MEASURE_RESULT.OK Then Return convertResult
            Catch e As Exception
                Return READ_MEASURE_RESULT.EXCEPTION
            End Try
        ElseIf m_Signature = ENCRIPTION_TYPE.AES_128 Then

            m_AES_BlockToDecrypt = GetAESBlockToDecrypt()

            If m_AES_BlockToDecrypt Is Nothing Then
                Return READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM
            End If

            Dim Result As Byte() = New Byte() {}

            Try
                'Code to Decrypt the block
                Dim mListOfAESKey As List(Of Byte())
                If String.IsNullOrEmpty(m_AESKeyMBUS) Then
                    If GetOffsetDisplacement() = 8 Then
                        'Used by Custom Maddalena for radio
                        m_M_Field(0) = m_PacketMBUSAsByteArray(15)
                        m_M_Field(1) = m_PacketMBUSAsByteArray(16)
                    End If

                    Result = MaddalenaAmr.WMBUSDecrypt.decryptBlock(A_Field, M_Field, GenerationField, m_MediumField, Count, m_AES_BlockToDecrypt)

                Else
                    mListOfAESKey = New List(Of Byte())
                    If GetOffsetDisplacement() = 8 Then
                        'Used by Custom Maddalena for radio
                        m_M_Field(0) = m_PacketMBUSAsByteArray(15)
                        m_M_Field(1) = m_PacketMBUSAsByteArray(16)
                    End If

                    mListOfAESKey.Add(SoapHexBinary.Parse(m_AESKeyMBUS).Value)

                    Result = MaddalenaAmr.WMBUSDecrypt.decryptBlock(A_Field, M_Field, GenerationField, m_MediumField, Count, m_AES_BlockToDecrypt, mListOfAESKey)

                End If

                If Result IsNot Nothing Then
                    ' Unlike the plaintext path, there is no empty-list check here; only the
                    ' converter's code is passed on.
                    If Result(0) = MADDALENA_CORRECT_DECRYPTION_CODE AndAlso Result(1) = MADDALENA_CORRECT_DECRYPTION_CODE Then
                        Dim convertResult = ConvertValueOfMeasureFromSS2WMBUSFieldPacket(Result, ListOfConsumptions, remoteReadingDate)
                        If convertResult <> READ_MEASURE_RESULT.OK Then Return convertResult
                    Else
                        Return READ_MEASURE_RESULT.ERROR_DECRYPT
                    End If
                Else
                    Return READ_MEASURE_RESULT.INVALID_KEY
                End If

            Catch ex As Exception
                Return READ_MEASURE_RESULT.EXCEPTION
            End Try

        End If

        Return READ_MEASURE_RESULT.OK
    End Function

    ''' <summary>
    ''' Chooses a parser by shortness and by M field. The EVO extractors run only when both the
    ''' possibly overwritten M_Field and the wire m_Header_M_Field are 24 34 in wire order. Every
    ''' other telegram goes to the FAW parsing.
    ''' </summary>
    Private Function ConvertValueOfMeasureFromFAWorRadioEVO_FieldPacket(ByRef result As Byte()) As SortedList(Of Date, Double)
        Dim ListOfConsumptions As SortedList(Of Date, Double) = New SortedList(Of Date, Double)
        Dim MeasureAsString As String = ""
        Dim valueOfMeasure As Double = 0.0

        If Not m_ShortTelegram Then
            If Me.M_Field(0) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(1) And Me.M_Field(1) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(0) And m_Header_M_Field(0) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(1) And m_Header_M_Field(1) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(0) Then
                ExtractMeasuresFromMadRadioEVOLongTelegram(result, ListOfConsumptions)
            Else
                ' A failed parse is thrown, so ReadMeasures reports EXCEPTION and not a partial list.
                If ExtractLastFifteenMonthsFromFAWLongTelegram(result, True, ListOfConsumptions) <> READ_MEASURE_RESULT.OK Then Throw New FormatException(ReadMeasureResultAsString(READ_MEASURE_RESULT.ERROR_FORMAT_TELEGRAM))
            End If
        Else
            If Me.M_Field(0) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(1) And Me.M_Field(1) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(0) And m_Header_M_Field(0) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(1) And m_Header_M_Field(1) = MBUS_MAD_EVO_IDENTIFICATOR_BYTE(0) Then
                ExtractMeasureFromMadRadioEVOShortTelegram(result, ListOfConsumptions)
            Else
                ' The short FAW date sits at bytes 2 to 7. The added leading 0 gives
                ' GetCurrentDateTime its seven-byte form, which needs bytes 2 and 3 to be 04 6D;
                ' otherwise today's date is used.
                Dim CurrentDateTime As Date = Date.Today
                Dim CurrentReadingDateTime As Date
                CurrentReadingDateTime = GetCurrentDateTime(New Byte() {0, result(2), result(3), result(4), result(5), result(6), result(7)})
                If CurrentReadingDateTime <> Date.MinValue AndAlso CurrentReadingDateTime <> Date.MaxValue Then
                    CurrentDateTime = CurrentReadingDateTime
                End If


                ' The VIF is at byte 9 and a four-byte little-endian value at 10 to 13. For
                ' example, bytes 10 27 00 00 become "00002710", which is 10000, and VIF 0x13 turns
                ' that into 10.0.
                Dim VIFByte As MBUS_VIF_EUM

                VIFByte = result(9)

                MeasureAsString = CUtils.ByteArrayToHexString({result(13), result(12), result(11), result(10)})

                valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)
                ' The error byte at 17 is always stored. Only a non-zero code also gets a
                ' timestamp, with the year cut to two digits, so 2024 becomes 24.
                m_Error_Field.ErrorCode = result(17)
                If m_Error_Field.ErrorCode <> 0 Then
                    m_Error_Field.stTime.Year = CInt(CurrentDateTime.Year.ToString.Substring(2, 2))
                    m_Error_Field.stTime.Month = CurrentDateTime.Month
                    m_Error_Field.stTime.Day = CurrentDateTime.Day
                    m_Error_Field.stTime.Hour = CurrentDateTime.Hour
                    m_Error_Field.stTime.Minute = CurrentDateTime.Minute
                    m_Error_Field.stTime.Second = CurrentDateTime.Second
                End If
                ' A short FAW telegram gives a single entry, keyed by the parsed date or by today.
                ListOfConsumptions.Add(CurrentDateTime, valueOfMeasure)

            End If

        End If
        Return ListOfConsumptions
    End Function

    ''' <summary>
    ''' The input is 8 hex digits, most significant first. Volume VIFs divide by 1000, 100 or 10,
    ''' and energy VIFs multiply by 1, 10, 100 or 0.1, so each group lands on one common scale. GJ
    ''' VIFs are scaled to GJ and converted at 277.7777 per GJ onto that energy scale. For
    ''' example "00002710" = 10000 gives 10.0 for L and 100000 for MWH_0_01. Any VIF not listed
    ''' returns the raw count.
    ''' </summary>
    Private Function MeasureAsStringToDouble(valueOfMeasureAsString As String, VIFByte As MBUS_VIF_EUM) As Double
        Select Case VIFByte
            Case MBUS_VIF_EUM.L
                Return (Convert.ToUInt64(valueOfMeasureAsString, 16) / 1000)
            Case MBUS_VIF_EUM.DL
                Return (Convert.ToUInt64(valueOfMeasureAsString, 16) / 100)
            Case MBUS_VIF_EUM.HL
                Return (Convert.ToUInt64(valueOfMeasureAsString, 16) / 10)
            Case MBUS_VIF_EUM.MWH_0_001
                Return Convert.ToUInt32(valueOfMeasureAsString, 16)
            Case MBUS_VIF_EUM.MWH_0_01
                Return (Convert.ToUInt32(valueOfMeasureAsString, 16)) * 10
            Case MBUS_VIF_EUM.MWH_0_1
                Return (Convert.ToUInt32(valueOfMeasureAsString, 16)) * 100
            Case MBUS_VIF_EUM.KWH_0_1
                Return (Convert.ToUInt64(valueOfMeasureAsString, 16) * 0.1)
            Case MBUS_VIF_EUM.GJ_0_001
                Return Convert.ToUInt64(valueOfMeasureAsString, 16) / 1000 * 277.7777
            Case MBUS_VIF_EUM.GJ_0_01
                Return Convert.ToUInt64(valueOfMeasureAsString, 16) / 100 * 277.7777
            Case MBUS_VIF_EUM.GJ_0_1
                Return Convert.ToUInt64(valueOfMeasureAsString, 16) / 10 * 277.7777
            Case Else
                Return Convert.ToUInt64(valueOfMeasureAsString, 16)
        End Select
    End Function

    ''' <summary>
    ''' When byte 0 is not the check value, returns False without adding anything. Otherwise it adds
    ''' two entries: the current reading and the reading at the end of the previous month.
    ''' </summary>
    Private Function ExtractMeasureFromMadRadioEVOShortTelegram(ByRef result As Byte(), ByRef LastPeriodConsumptions As SortedList(Of Date, Double)) As Boolean
        Dim MeasureAsString As String = ""
        Dim valueOfMeasure As Double = 0.0

        If result(0) <> MADDALENA_CORRECT_DECRYPTION_CODE Then
            Return False
        End If

        Dim CurrentDateTime As Date = Date.Today
        Dim CurrentReadingDateTime As Date

        Dim DueDateTime As Date

        Dim VIFByte As MBUS_VIF_EUM

        VIFByte = result(3)

        ' The current value has its VIF at byte 3 and a little-endian value at 4 to 7. The date at
        ' 8 to 13 must start with 04 6D, or today is used.
        MeasureAsString = CUtils.ByteArrayToHexString({result(7), result(6), result(5), result(4)})

        valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

        CurrentReadingDateTime = GetCurrentDateTime(New Byte() {0, result(8), result(9), result(10), result(11), result(12), result(13)})
        If CurrentReadingDateTime <> Date.MinValue AndAlso CurrentReadingDateTime <> Date.MaxValue Then
            CurrentDateTime = CurrentReadingDateTime
        End If


        LastPeriodConsumptions.Add(CurrentDateTime, valueOfMeasure)

        ' The month-end key is the last day of the previous month.
        DueDateTime = CurrentDateTime.AddMonths(-1)
        ' This Select gives the same result as Date.DaysInMonth; a reading on 15 March 2024 gives
        ' the key 29 February 2024.
        Dim dayInMonth = 0
        Select Case DueDateTime.Month
            Case 1, 3, 5, 7, 8, 10, 12
                dayInMonth = 31
            Case 2
                dayInMonth = Date.DaysInMonth(DueDateTime.Year, 2)
            Case 4, 6, 9, 11
                dayInMonth = 30
        End Select

        ' The month-end value comes from bytes 42 to 45 and is scaled with the VIF at byte 30.
        MeasureAsString = CUtils.ByteArrayToHexString({result(45), result(44), result(43), result(42)})

        VIFByte = result(30)

        valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

        ' SortedList.Add throws on a duplicate key; these two keys always differ because the
        ' second lies in the previous month.
        LastPeriodConsumptions.Add(New Date(DueDateTime.Year, DueDateTime.Month, dayInMonth), valueOfMeasure)
        ' Error byte 17 is stored; when it is non-zero, it is stamped with the current reading
        ' date.
        m_Error_Field.ErrorCode = result(17)
        If m_Error_Field.ErrorCode <> 0 Then
            m_Error_Field.stTime.Year = CInt(CurrentDateTime.Year.ToString.Substring(2, 2))
            m_Error_Field.stTime.Month = CurrentDateTime.Month
            m_Error_Field.stTime.Day = CurrentDateTime.Day
            m_Error_Field.stTime.Hour = CurrentDateTime.Hour
            m_Error_Field.stTime.Minute = CurrentDateTime.Minute
            m_Error_Field.stTime.Second = CurrentDateTime.Second
        End If

    End Function


    ''' <summary>
    ''' Adds the current reading, then one month-end entry per seven-byte record from byte 77 on.
    ''' Nothing is added when byte 0 is not the check value.
    ''' </summary>
    Private Function ExtractMeasuresFromMadRadioEVOLongTelegram(ByRef result As Byte(), ByRef LastPeriodConsumptions As SortedList(Of Date, Double)) As Boolean
        Dim MeasureAsString As String = ""
        Dim valueOfMeasure As Double = 0.0

        If result(0) <> MADDALENA_CORRECT_DECRYPTION_CODE Then
            Return False
        End If

        Dim CurrentDateTime As Date = Date.Today
        Dim CurrentReadingDateTime As Date

        Dim DueDateTime As Date

        Dim VIFByte As MBUS_VIF_EUM

        VIFByte = result(3)

        MeasureAsString = CUtils.ByteArrayToHexString({result(7), result(6), result(5), result(4)})

        valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

        CurrentReadingDateTime = GetCurrentDateTime(New Byte() {0, result(8), result(9), result(10), result(11), result(12), result(13)})
        If CurrentReadingDateTime <> Date.MinValue AndAlso CurrentReadingDateTime <> Date.MaxValue Then
            CurrentDateTime = CurrentReadingDateTime
        End If

        LastPeriodConsumptions.Add(CurrentDateTime, valueOfMeasure)

        VIFByte = result(30)

        MeasureAsString = CUtils.ByteArrayToHexString({result(34), result(33), result(32), result(31)})

        valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

        ' This VIF stays in VIFByte and scales every monthly record in the loop below.
        VIFByte = result(41)

        MeasureAsString = CUtils.ByteArrayToHexString({result(45), result(44), result(43), result(42)})
        valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

        ' Records start at 77 and step by 7, with the four value bytes first, while the index is
        ' below Length - 1. For example, a 120-byte block gives records at 77, 84, 91, 98, 105 and
        ' 112, keyed 1 to 6 months back.
        Dim indexByte As Integer = 77
        Dim i As Integer = 1
        While indexByte < result.Length - 1
            'Current date is the DueDate of reading
            MeasureAsString = CUtils.ByteArrayToHexString({result(indexByte + 3), result(indexByte + 2), result(indexByte + 1), result(indexByte)})
            valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, VIFByte)

            ' AddMonths clamps the day to the target month, and only the month and year are kept
            ' for the month-end key.
            DueDateTime = CurrentDateTime.AddMonths(-i)
            Dim dayInMonth = 0
            Select Case DueDateTime.Month
                Case 1, 3, 5, 7, 8, 10, 12
                    dayInMonth = 31
                Case 2
                    dayInMonth = Date.DaysInMonth(DueDateTime.Year, 2)
                Case 4, 6, 9, 11
                    dayInMonth = 30
            End Select
            LastPeriodConsumptions.Add(New Date(DueDateTime.Year, DueDateTime.Month, dayInMonth), valueOfMeasure)

            indexByte = indexByte + 7
            i = i + 1
        End While

    End Function


    ''' <summary>
    ''' Stores the error byte at 15, then 15 month-end readings from byte 16, then, for generation 3
    ''' and above, the current reading. Any exception, including a date out of range, returns
    ''' EXCEPTION, which the converter turns into a FormatException.
    ''' </summary>
    Public Function ExtractLastFifteenMonthsFromFAWLongTelegram(ByRef result As Byte(), verbose As Boolean, ByRef LastPeriodConsumptions As SortedList(Of Date, Double)) As READ_MEASURE_RESULT
        Try

            Dim MeasureAsString As String
            Dim valueOfMeasure As Double
            Dim byteIndex As Integer

            m_Error_Field.ErrorCode = result(15)
            If m_Error_Field.ErrorCode <> 0 Then
                ' The timestamp comes from the effective reading date passed to the constructor,
                ' not from the payload.
                m_Error_Field.stTime.Year = CInt(m_EffectiveDateOfRemoteReading.Year.ToString.Substring(2, 2))
                m_Error_Field.stTime.Month = m_EffectiveDateOfRemoteReading.Month
                m_Error_Field.stTime.Day = m_EffectiveDateOfRemoteReading.Day
                m_Error_Field.stTime.Hour = m_EffectiveDateOfRemoteReading.Hour
                m_Error_Field.stTime.Minute = m_EffectiveDateOfRemoteReading.Minute
                m_Error_Field.stTime.Second = m_EffectiveDateOfRemoteReading.Second
            End If

            byteIndex = 16
            Dim RadioEVOFawReadingDate As Date
            RadioEVOFawReadingDate = m_EffectiveDateOfRemoteReading

            ' Generation 3 and above carry the reading date at 121 to 126, which must start with
            ' 04 6D. Otherwise GetCurrentDateTime returns Date.MinValue, the AddMonths below
            ' throws, and the result is EXCEPTION.
            If GenerationField >= 3 Then
                Dim index = 121
                RadioEVOFawReadingDate = GetCurrentDateTime(New Byte() {0, result(index), result(index + 1), result(index + 2), result(index + 3), result(index + 4), result(index + 5)})
            End If

            ' Each of the 15 records is 7 bytes: two skipped bytes, the VIF, then a 4-byte
            ' little-endian value. Record 1 has its VIF at 18 and its value at 19-22. After 15
            ' records byteIndex is 16 + 15 * 7 = 121, the same offset the date block above is read
            ' from.
            For i As Integer = 1 To NUMBER_of_END_MONTHS
                'Current date is the DueDate of reading
                Dim DueDateTime = RadioEVOFawReadingDate.AddMonths(-i)
                Dim Month As Integer = DueDateTime.Month
                Dim Year As Integer = DueDateTime.Year
                Dim dayInMonth As Integer = 1
                Select Case Month
                    Case 1, 3, 5, 7, 8, 10, 12 ' Jan, Mar, May, Jul, Aug, Oct, Dec
                        dayInMonth = 31
                    Case 2
                        dayInMonth = Date.DaysInMonth(Year, 2)
                    Case 4, 6, 9, 11 ' Apr, Jun, Sep, Nov
                        dayInMonth = 30
                End Select

                ' For a reading date of 10 May 2024, i = 1 gives 30 April 2024 and i = 3 gives 29
                ' February 2024.
                Dim CurrentDueReadingDate = New Date(Year, Month, dayInMonth)

                byteIndex = byteIndex + 2

                Dim vifByte = result(byteIndex)

                MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                byteIndex = byteIndex + 5

                valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, vifByte)
                LastPeriodConsumptions.Add(CurrentDueReadingDate, valueOfMeasure)

            Next

            ' byteIndex is now 121, so this parses the same date block as above. It then checks
            ' byte 127 for a DIF 04 current reading, with the VIF at 128 and the value at 129 to
            ' 132.
            If GenerationField >= 3 Then
                'Extracts Faw Current Reading Date
                m_FawCurrentReadingDate = GetCurrentDateTime(New Byte() {0, result(byteIndex), result(byteIndex + 1), result(byteIndex + 2), result(byteIndex + 3), result(byteIndex + 4), result(byteIndex + 5)})
                byteIndex = byteIndex + 6
                If result(byteIndex) = &H4 Then
                    byteIndex = byteIndex + 1
                    Dim vifByte = result(byteIndex)
                    MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                    valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, vifByte)
                    ' Keyed by the date itself, which cannot clash with the month-end keys, since
                    ' those all lie in earlier months.
                    LastPeriodConsumptions.Add(m_FawCurrentReadingDate, valueOfMeasure)

                End If
            End If

        Catch ex As Exception
            Return READ_MEASURE_RESULT.EXCEPTION
        End Try

        Return READ_MEASURE_RESULT.OK
    End Function

    ''' <summary>
    ''' Decodes a date in one of three layouts chosen by array length: 2 bytes, 4 bytes, or any
    ''' other length with bytes 1 and 2 equal to 04 6D. Anything else returns Date.MinValue, which
    ''' most callers test for. Field values out of range make the Date constructor throw, and the
    ''' callers' Try blocks or ReadMeasures turn that into EXCEPTION.
    ''' </summary>
    Protected Function GetCurrentDateTime(ByRef result As Byte()) As Date

        'Get Current Date and Time
        If result.Length = 2 Then
            ' The day is bits 0 to 4 of byte 0 and the month is bits 0 to 3 of byte 1. The year
            ' offset takes bits 5 to 7 of byte 0 as its low three bits and the high nibble of byte
            ' 1 as bits 3 to 6. For example, bytes 2F 1C give day 15, month 12 and offset 1 Or 8 =
            ' 9, so 15 December 2009.
            Dim dayOfMonth As UInt16 = result(0) And 31
            Dim monthOfYear As Integer = result(1) And &HF
            Dim yearLow As UInt16 = (result(0) And &HE0)
            yearLow = yearLow >> 5
            Dim yearHigh As UInt16 = (result(1) And &HF0)
            yearHigh = yearHigh >> 1
            Dim yearOffset As UInt16 = yearLow Or yearHigh
            Return New Date(2000 + yearOffset, monthOfYear, dayOfMonth)
        ElseIf result.Length = 4 Then
            ' Reads the bytes most significant first: year offset in bits 26 to 31, month 22 to
            ' 25, day 17 to 21, hour 12 to 16, minute 6 to 11, second 0 to 5.
            Dim packedDateTime As UInteger = ((CUInt(result(0)) << 8 Or result(1)) << 8 Or result(2)) << 8 Or result(3)

            Dim yearPart As Integer = (packedDateTime >> 26)
            Dim monthPart As Integer = (packedDateTime >> 22)
            monthPart = monthPart And &HF
            Dim dayPart As Integer = (packedDateTime >> 17)
            dayPart = dayPart And &H1F
            Dim hourPart As Integer = (packedDateTime >> 12)
            hourPart = hourPart And &H1F
            Dim minPart As Integer = (packedDateTime >> 6)
            minPart = minPart And &H3F
            Dim secPart As Integer = packedDateTime And &H3F

            Return New Date(2000 + yearPart, monthPart, dayPart, hourPart, minPart, secPart)
        ElseIf result(1) = &H4 And result(2) = &H6D Then
            Dim dayPart = result(5) And &H1F
            Dim monthPart = result(6) And &HF
            ' These are floating divisions rounded by CInt. For example, a day byte whose top bits
            ' are 0xA0 contributes 160 / 31 = 5, and a month byte whose high nibble (year bits 3 to
            ' 6) is 0x30 contributes (48 / 15 = 3) * 8 = 24, giving a year in century of 29.
            ' The hour byte holds the hundred-year in bits 5 and 6; bit 7 is the summer-time flag.
            Dim yearPart = CInt((result(4) And &H60) / 31)
            Dim yearInCentury = CInt((result(5) And &HE0) / 31)
            yearInCentury = yearInCentury + (CInt((result(6) And &HF0) / 15) * 8)

            ' Century bits giving 0, 1, 2 or 3 yield 1900, 2000, 2100 or 2200 plus the year in
            ' century; hour-byte bits 0x20 give 2000.
            yearPart = 1900 + (yearPart * 100) + yearInCentury

            Return New Date(yearPart, monthPart, dayPart)

        End If
        Return Date.MinValue
    End Function


    ''' <summary>
    ''' Follows the same layout as the SS2 heat telegram, but returns Double readings. The layout is
    ''' a dated DIF 04 reading, a mandatory 01 FD 17 error record, a DIF 04 volume record, then
    ''' month-end history records until GetEndMonth returns 0. A missing mandatory marker returns
    ''' EXCEPTION.
    ''' </summary>
    Private Function ExtractLastFifteenMonthsFromSS2HotMeterLongTelegram(ByRef result As Byte(),
                                                                         ByRef LastPeriodConsumptions As SortedList(Of Date, Double)) As READ_MEASURE_RESULT
        Try
            Dim MeasureAsString As String
            Dim valueOfMeasure As Double
            Dim byteIndex As Integer
            Dim vifByte As MBUS_VIF_EUM

            Dim CurrentReadingDateTime As Date
            ' Unlike the short parsers, a date not in the 04 6D form is an error here rather than
            ' a fallback to today.
            CurrentReadingDateTime = GetCurrentDateTime(New Byte() {0, result(2), result(3), result(4), result(5), result(6), result(7)})

            If CurrentReadingDateTime = Date.MinValue Then
                Return READ_MEASURE_RESULT.EXCEPTION
            End If

            byteIndex = 8

            If result(byteIndex) <> &H4 Then
                Return READ_MEASURE_RESULT.EXCEPTION
            End If

            byteIndex = byteIndex + 1

            ' A VIF byte FB acts as a prefix: the next byte becomes the VIF, and the four value
            ' bytes follow that byte.
            If result(byteIndex) <> &HFB Then
                vifByte = result(byteIndex)
            Else
                byteIndex = byteIndex + 1
                vifByte = result(byteIndex)
            End If

            MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

            valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, vifByte)

            LastPeriodConsumptions.Add(CurrentReadingDateTime, valueOfMeasure)

            byteIndex = byteIndex + 5

            ' The value must be followed by an error record 01 FD 17 and its code byte; any other
            ' bytes return EXCEPTION.
            If result(byteIndex) <> &H1 Then
                Return READ_MEASURE_RESULT.EXCEPTION
            End If

            byteIndex = byteIndex + 1

            If result(byteIndex) = &HFD And result(byteIndex + 1) = &H17 Then
                'vif-Code = fD -> Error
                byteIndex = byteIndex + 2

                m_Error_Field.ErrorCode = result(byteIndex)
                If m_Error_Field.ErrorCode <> 0 Then
                    m_Error_Field.stTime.Year = CurrentReadingDateTime.Year - 2000
                    m_Error_Field.stTime.Month = CurrentReadingDateTime.Month
                    m_Error_Field.stTime.Day = CurrentReadingDateTime.Day
                    m_Error_Field.stTime.Hour = CurrentReadingDateTime.Hour
                    m_Error_Field.stTime.Minute = CurrentReadingDateTime.Minute
                    m_Error_Field.stTime.Second = CurrentReadingDateTime.Second
                End If

                byteIndex = byteIndex + 1
            Else
                Return READ_MEASURE_RESULT.EXCEPTION
            End If

            ' A DIF 04 volume record is mandatory after the error byte.
            If result(byteIndex) <> &H4 Then
                Return READ_MEASURE_RESULT.EXCEPTION
            End If

            byteIndex = byteIndex + 1

            ' With an FB volume VIF, the whole six-byte record is skipped, and TotalVolume and
            ' ReadingDate stay unset.
            If result(byteIndex) <> &HFB Then
                vifByte = result(byteIndex)

                MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})


                m_TotalVolume = MeasureAsStringToDouble(MeasureAsString, vifByte)

                m_ReadingDate = CurrentReadingDateTime

                byteIndex = byteIndex + 5
            Else
                byteIndex = byteIndex + 6
            End If

            ' Each history record moves the key back to the last day of the previous month,
            ' whatever storage number GetEndMonth returned. Only three outcomes matter: 0 stops, 1
            ' means one DIF byte, and any other value means DIF plus DIFE.
            While byteIndex < result.Length

                ' Reading byteIndex + 1 past the end throws, and the Catch turns that into
                ' EXCEPTION.
                Dim monthBytesLenght = GetEndMonth(result(byteIndex), result(byteIndex + 1))
                If monthBytesLenght = 0 Then
                    Exit While
                ElseIf monthBytesLenght = 1 Then
                    'VIF
                    byteIndex = byteIndex + 1
                Else
                    'VIFe
                    byteIndex = byteIndex + 2
                End If

                If result(byteIndex) <> &HFB Then
                    vifByte = result(byteIndex)
                Else
                    byteIndex = byteIndex + 1
                    vifByte = result(byteIndex)
                End If

                MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                valueOfMeasure = MeasureAsStringToDouble(MeasureAsString, vifByte)

                CurrentReadingDateTime = CurrentReadingDateTime.AddDays(-CurrentReadingDateTime.Day)

                LastPeriodConsumptions.Add(CurrentReadingDateTime, valueOfMeasure)

                byteIndex = byteIndex + 5

            End While

        Catch ex As Exception
            Return READ_MEASURE_RESULT.EXCEPTION
        End Try

        Return READ_MEASURE_RESULT.OK
    End Function

    ''' <summary>
    ''' Returns the storage number of a history record. DIF 44 gives 1. DIF 84 or C4 with a DIFE of
    ''' 1 to 7 gives 2 × DIFE plus DIF bit 6, so 84 03 gives 6 and C4 03 gives 7. Any other pair,
    ''' including 84 or C4 with another DIFE, returns the default 0, which ends the callers' loops.
    ''' </summary>
    Private Function GetEndMonth(DIF1 As Byte, DIF2 As Byte) As Integer
        If DIF1 = &H44 Then
            Return 1
        ElseIf DIF1 = &H84 Then
            Select Case DIF2
                Case &H1
                    Return 2
                Case &H2
                    Return 4
                Case &H3
                    Return 6
                Case &H4
                    Return 8
                Case &H5
                    Return 10
                Case &H6
                    Return 12
                Case &H7
                    Return 14
            End Select
        ElseIf DIF1 = &HC4 Then
            Select Case DIF2
                Case &H1
                    Return 3
                Case &H2
                    Return 5
                Case &H3
                    Return 7
                Case &H4
                    Return 9
                Case &H5
                    Return 11
                Case &H6
                    Return 13
                Case &H7
                    Return 15
            End Select
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 1 for DIF 44, the DIFE unchanged for DIF 84 or C4, and 0 for anything else. The
    ''' caller stops on 0, so a DIFE of 0 also ends the history.
    ''' </summary>
    Private Function GetEndMonthSS3(DIF1 As Byte, DIF2 As Byte) As Integer


        If DIF1 = &H44 Then
            Return 1
        ElseIf DIF1 = &H84 Or DIF1 = &HC4 Then
            Return DIF2
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Long telegrams go to the SS2 history parser, and its result code is returned. Short
    ''' telegrams are parsed only for CI 7A, into one entry at the telegram date holding heat,
    ''' optional cold and total volume. Any other CI adds nothing and still returns OK, and an entry
    ''' whose date is already in the list is not replaced.
    ''' </summary>
    Private Function ConvertValueOfMeasureFromSS2WMBUSFieldPacket(ByRef result As Byte(), ByRef ListOfConsumptions As SortedList(Of Date, CMaddalenaSS2Measures), remoteReadingDate As Date) As READ_MEASURE_RESULT
        Dim MeasureAsString As String = ""
        Dim valueOfMeasureHeat As Double = 0.0
        Dim valueOfMeasureCold As Double = 0.0
        Dim VIFByte As MBUS_VIF_EUM

        If Not m_ShortTelegram Then
            Return ExtractLastFifteenMonthsFromSS2HotMeterLongTelegram(result, ListOfConsumptions, remoteReadingDate)
        Else
            Dim CurrentDateTime As Date = Date.Today
            Dim measures As CMaddalenaSS2Measures

            measures = New CMaddalenaSS2Measures
            'FORMATO: VIF(7Ah) 	+ CI (72h)	+	RD(4Bh)
            If Me.CI_Field = CI_FIELD_TYPE.CI_7A Then
                Dim byteIndex As Integer
                byteIndex = 0
                ' The date is at bytes 2 to 7 in the 04 6D form.
                CurrentDateTime = GetCurrentDateTime(New Byte() {0, result(2), result(3), result(4), result(5), result(6), result(7)})
                If CurrentDateTime <> Date.MinValue Then
                    byteIndex = byteIndex + 8
                    ' The heat record is DIF 04 at byte 8, then the VIF after an optional FB
                    ' prefix, then a four-byte little-endian value.
                    If result(byteIndex) = &H4 Then
                        byteIndex = byteIndex + 1
                        If result(byteIndex) <> &HFB Then
                            VIFByte = result(byteIndex)
                        Else
                            byteIndex = byteIndex + 1
                            VIFByte = result(byteIndex)
                        End If

                    End If

                    MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                    valueOfMeasureHeat = MeasureAsStringToDouble(MeasureAsString, VIFByte)

                    byteIndex = byteIndex + 5

                    ' An optional cold record follows, marked by DIF 84 with DIFE 10. Without it,
                    ' ColdEnergy keeps its default of 0.
                    If result(byteIndex) = &H84 And result(byteIndex + 1) = &H10 Then

                        byteIndex = byteIndex + 2
                        If result(byteIndex) <> &HFB Then
                            VIFByte = result(byteIndex)
                        Else
                            byteIndex = byteIndex + 1
                            VIFByte = result(byteIndex)
                        End If

                        MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                        valueOfMeasureCold = MeasureAsStringToDouble(MeasureAsString, VIFByte)
                        measures.ColdEnergy = valueOfMeasureCold
                        byteIndex = byteIndex + 5
                    End If

                    ' Reads the optional error record 01 FD 17, leaving byteIndex on the error
                    ' byte itself.
                    If result(byteIndex) = &H1 Then

                        byteIndex = byteIndex + 1

                        If result(byteIndex) = &HFD And result(byteIndex + 1) = &H17 Then
                            'vif-Code = fD -> Error
                            byteIndex = byteIndex + 2

                            m_Error_Field.ErrorCode = result(byteIndex)
                            If m_Error_Field.ErrorCode <> 0 Then
                                m_Error_Field.stTime.Year = CurrentDateTime.Year - 2000
                                m_Error_Field.stTime.Month = CurrentDateTime.Month
                                m_Error_Field.stTime.Day = CurrentDateTime.Day
                                m_Error_Field.stTime.Hour = CurrentDateTime.Hour
                                m_Error_Field.stTime.Minute = CurrentDateTime.Minute
                                m_Error_Field.stTime.Second = CurrentDateTime.Second
                            End If

                        End If
                    End If

                    measures.HeatEnergy = valueOfMeasureHeat


                End If

                'Read total volume
                byteIndex = byteIndex + 1
                If result(byteIndex) = &H4 Then
                    byteIndex = byteIndex + 1
                    VIFByte = result(byteIndex)

                    MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                    m_TotalVolume = MeasureAsStringToDouble(MeasureAsString, VIFByte)
                    measures.TotalVolume = m_TotalVolume

                End If
                ' The ContainsKey test guards the Add, which would throw on a duplicate date.
                If Not ListOfConsumptions.ContainsKey(CurrentDateTime) Then
                    ListOfConsumptions.Add(CurrentDateTime, measures)
                End If

            End If

        End If
        Return READ_MEASURE_RESULT.OK
    End Function


    ''' <summary>
    ''' Parses one long telegram into the shared list keyed by date. Heat and cold merge into one
    ''' measures entry per key, so separate heat and cold telegrams complete the same entries.
    ''' Status bits 0 and 1 pick the kind: 0 is a heat telegram with its own date, and 1 is a
    ''' continuation whose dates start from the latest key in the list.
    ''' </summary>
    Private Function ExtractLastFifteenMonthsFromSS2HotMeterLongTelegram(ByRef result As Byte(),
                                                                         ByRef LastPeriodConsumptions As SortedList(Of Date, CMaddalenaSS2Measures),
                                                                         remoteReadingDate As Date) As READ_MEASURE_RESULT
        Try
            Dim MeasureAsString As String
            Dim byteIndex As Integer
            Dim vifByte As MBUS_VIF_EUM

            Dim CurrentReadingDateTime As Date

            byteIndex = 8

            ' A continuation carries no date. It starts from the latest key, since SortedList
            ' keeps keys ascending, or from remoteReadingDate when the list is empty; its records
            ' start right after the first two bytes.
            If (m_Status And &H3) = &H1 Then
                If LastPeriodConsumptions.Count > 0 Then
                    CurrentReadingDateTime = LastPeriodConsumptions.Last.Key
                Else
                    CurrentReadingDateTime = remoteReadingDate
                End If

                'Next Readings counting from previous reading date
                byteIndex = 2
            Else
                ' Other status values read the date from bytes 2 to 7 and return EXCEPTION when it
                ' is not in the 04 6D form.
                CurrentReadingDateTime = GetCurrentDateTime(New Byte() {0, result(2), result(3), result(4), result(5), result(6), result(7)})
                If CurrentReadingDateTime = Date.MinValue Then
                    Return READ_MEASURE_RESULT.EXCEPTION
                End If
            End If

            ' Type is 0 without the tail descriptor, and the layout is then found by DIF markers;
            ' with the descriptor it is 5, and fixed offsets are used.
            If m_SS_RR_S3_Type = 0 Then


                If result(byteIndex) <> &H4 Then
                    Return READ_MEASURE_RESULT.EXCEPTION
                End If

                byteIndex = byteIndex + 1

                If result(byteIndex) <> &HFB Then
                    vifByte = result(byteIndex)
                Else
                    byteIndex = byteIndex + 1
                    vifByte = result(byteIndex)
                End If

                MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                Dim currentMeasureValue = MeasureAsStringToDouble(MeasureAsString, vifByte)

                ' Status 0 writes heat and status 1 writes cold, into the entry with the latest
                ' date if the list has one, otherwise into a new entry at the telegram date.
                ' Status 2 or 3 stores nothing here.
                If (m_Status And &H3) = &H0 Then
                    If LastPeriodConsumptions.Count > 0 Then
                        LastPeriodConsumptions.Last.Value.HeatEnergy = currentMeasureValue
                    Else
                        Dim heatMeasure = New CMaddalenaSS2Measures
                        heatMeasure.HeatEnergy = currentMeasureValue
                        LastPeriodConsumptions.Add(CurrentReadingDateTime, heatMeasure)
                    End If
                ElseIf (m_Status And &H3) = &H1 Then
                    If LastPeriodConsumptions.Count > 0 Then
                        LastPeriodConsumptions.Last.Value.ColdEnergy = currentMeasureValue
                    Else
                        Dim coldMeasure = New CMaddalenaSS2Measures
                        coldMeasure.ColdEnergy = currentMeasureValue
                        LastPeriodConsumptions.Add(CurrentReadingDateTime, coldMeasure)
                    End If
                End If

                byteIndex = byteIndex + 5

                ' The error and volume records are read only for status 0.
                If (m_Status And &H3) = 0 Then

                    If result(byteIndex) <> &H1 Then
                        Return READ_MEASURE_RESULT.EXCEPTION
                    End If

                    byteIndex = byteIndex + 1

                    If result(byteIndex) = &HFD And result(byteIndex + 1) = &H17 Then
                        'vif-Code = fD -> Error
                        byteIndex = byteIndex + 2

                        m_Error_Field.ErrorCode = result(byteIndex)
                        If m_Error_Field.ErrorCode <> 0 Then
                            m_Error_Field.stTime.Year = CurrentReadingDateTime.Year - 2000
                            m_Error_Field.stTime.Month = CurrentReadingDateTime.Month
                            m_Error_Field.stTime.Day = CurrentReadingDateTime.Day
                            m_Error_Field.stTime.Hour = CurrentReadingDateTime.Hour
                            m_Error_Field.stTime.Minute = CurrentReadingDateTime.Minute
                            m_Error_Field.stTime.Second = CurrentReadingDateTime.Second
                        End If

                        byteIndex = byteIndex + 1
                    Else
                        Return READ_MEASURE_RESULT.EXCEPTION
                    End If

                    If result(byteIndex) <> &H4 Then
                        Return READ_MEASURE_RESULT.EXCEPTION
                    End If

                    byteIndex = byteIndex + 1

                    If result(byteIndex) <> &HFB Then
                        vifByte = result(byteIndex)

                        MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                        m_TotalVolume = MeasureAsStringToDouble(MeasureAsString, vifByte)
                        m_ReadingDate = CurrentReadingDateTime

                        byteIndex = byteIndex + 5
                    Else
                        byteIndex = byteIndex + 6
                    End If
                End If

                ' Walks the history the same way as the Double variant, stopping when GetEndMonth
                ' returns 0 or when an index past the end throws into the Catch.
                While byteIndex < result.Length

                    Dim monthBytesLenght = GetEndMonth(result(byteIndex), result(byteIndex + 1))
                    If monthBytesLenght = 0 Then
                        Exit While
                    ElseIf monthBytesLenght = 1 Then
                        'VIF
                        byteIndex = byteIndex + 1
                    Else
                        'VIFe
                        byteIndex = byteIndex + 2
                    End If

                    If result(byteIndex) <> &HFB Then
                        vifByte = result(byteIndex)
                    Else
                        byteIndex = byteIndex + 1
                        vifByte = result(byteIndex)
                    End If

                    MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                    currentMeasureValue = MeasureAsStringToDouble(MeasureAsString, vifByte)

                    ' AddDays(-Day) moves to the last day of the previous month and keeps the time
                    ' of day. A reading on 15 March becomes the last day of February (29 in a leap
                    ' year), then 31 January.
                    CurrentReadingDateTime = CurrentReadingDateTime.AddDays(-CurrentReadingDateTime.Day)

                    ' Status 0 fills HeatEnergy and every other status fills ColdEnergy, updating
                    ' an existing month-end entry or adding one. For example, a heat telegram read
                    ' on 15 March 2024 adds 15 March, 29 February and 31 January. A cold
                    ' continuation that follows starts from 15 March and fills ColdEnergy of those
                    ' same month-ends.
                    If (m_Status And &H3) = 0 Then
                        If LastPeriodConsumptions.ContainsKey(CurrentReadingDateTime) Then
                            LastPeriodConsumptions(CurrentReadingDateTime).HeatEnergy = currentMeasureValue
                        Else
                            Dim heatMeasure As New CMaddalenaSS2Measures
                            heatMeasure.HeatEnergy = currentMeasureValue
                            LastPeriodConsumptions.Add(CurrentReadingDateTime, heatMeasure)
                        End If
                    ElseIf LastPeriodConsumptions.ContainsKey(CurrentReadingDateTime) Then
                        LastPeriodConsumptions(CurrentReadingDateTime).ColdEnergy = currentMeasureValue
                    Else
                        Dim coldMeasure As New CMaddalenaSS2Measures
                        coldMeasure.ColdEnergy = currentMeasureValue
                        LastPeriodConsumptions.Add(CurrentReadingDateTime, coldMeasure)
                    End If

                    byteIndex = byteIndex + 5

                End While
            Else
                ' A HEAT block must start with DIF 04. A COLD block must start with 84, which
                ' carries one DIFE byte; that byte is skipped just below.
                If ((m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT And Not result(byteIndex) = &H4) Or (m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD And Not result(byteIndex) = &H84)) Then
                    Return READ_MEASURE_RESULT.EXCEPTION
                End If

                ' Steps past the DIF, and for COLD past its DIFE as well.
                byteIndex = byteIndex + 1
                If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD Then
                    byteIndex = byteIndex + 1
                End If
                If result(byteIndex) <> &HFB Then
                    vifByte = result(byteIndex)

                Else
                    byteIndex = byteIndex + 1
                    vifByte = result(byteIndex)
                End If

                MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                Dim currentMeasureValue = MeasureAsStringToDouble(MeasureAsString, vifByte)


                ' The current value merges into the entry at the telegram date, whichever typology
                ' arrives first.
                Dim measure As CMaddalenaSS2Measures = Nothing
                If Not LastPeriodConsumptions.ContainsKey(CurrentReadingDateTime) Then
                    measure = New CMaddalenaSS2Measures()
                    If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT Then
                        measure.HeatEnergy = currentMeasureValue
                    ElseIf m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD Then
                        measure.ColdEnergy = currentMeasureValue
                    End If
                    LastPeriodConsumptions.Add(CurrentReadingDateTime, measure)
                Else
                    measure = LastPeriodConsumptions(CurrentReadingDateTime)
                    If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT Then
                        measure.HeatEnergy = currentMeasureValue
                    ElseIf m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD Then
                        measure.ColdEnergy = currentMeasureValue
                    End If
                End If

                ' HEAT steps past its value (5 bytes) and a following six-byte record that is not
                ' stored, then reads the error record for status 0.
                If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT Then
                    byteIndex = byteIndex + 5
                    'get heat power
                    byteIndex = byteIndex + 6

                    If (m_Status And &H3) = 0 Then

                        If result(byteIndex) <> &H1 Then
                            Return READ_MEASURE_RESULT.EXCEPTION
                        End If

                        byteIndex = byteIndex + 1

                        If result(byteIndex) = &HFD And result(byteIndex + 1) = &H17 Then
                            'vif-Code = fD -> Error
                            byteIndex = byteIndex + 2

                            m_Error_Field.ErrorCode = result(byteIndex)
                            If m_Error_Field.ErrorCode <> 0 Then
                                m_Error_Field.stTime.Year = CurrentReadingDateTime.Year - 2000
                                m_Error_Field.stTime.Month = CurrentReadingDateTime.Month
                                m_Error_Field.stTime.Day = CurrentReadingDateTime.Day
                                m_Error_Field.stTime.Hour = CurrentReadingDateTime.Hour
                                m_Error_Field.stTime.Minute = CurrentReadingDateTime.Minute
                                m_Error_Field.stTime.Second = CurrentReadingDateTime.Second
                            End If

                            byteIndex = byteIndex + 1
                        Else
                            Return READ_MEASURE_RESULT.EXCEPTION
                        End If
                    End If

                End If

                ' The history start is then fixed at 34 for HEAT and 26 for COLD, regardless of
                ' the running index; other typologies keep the running index.
                If (m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT) Then
                    byteIndex = 34
                ElseIf (m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD) Then
                    byteIndex = 26
                End If

                ' monthCount also counts the record that stops the loop, so at most 15 month-end
                ' entries are added.
                Dim monthCount = 0
                While byteIndex < result.Length

                    Dim monthBytesLenght = GetEndMonthSS3(result(byteIndex), result(byteIndex + 1))
                    monthCount += 1

                    If monthBytesLenght = 0 Or monthCount > NUMBER_of_END_MONTHS Then
                        Exit While
                    End If

                    ' Each record is stepped over as two bytes, DIF and DIFE, before the VIF.
                    byteIndex = byteIndex + 2

                    If result(byteIndex) <> &HFB Then
                        vifByte = result(byteIndex)

                    Else
                        byteIndex = byteIndex + 1
                        vifByte = result(byteIndex)
                    End If

                    MeasureAsString = CUtils.ByteArrayToHexString({result(byteIndex + 4), result(byteIndex + 3), result(byteIndex + 2), result(byteIndex + 1)})

                    currentMeasureValue = MeasureAsStringToDouble(MeasureAsString, vifByte)

                    CurrentReadingDateTime = CurrentReadingDateTime.AddDays(-CurrentReadingDateTime.Day)

                    Dim measurePerMonth As CMaddalenaSS2Measures = Nothing
                    ' Keys.Contains gives the same answer as ContainsKey. An existing month-end
                    ' entry gets only the field for this typology, so the other field keeps what
                    ' an earlier telegram set.
                    If Not LastPeriodConsumptions.Keys.Contains(CurrentReadingDateTime) Then
                        measurePerMonth = New CMaddalenaSS2Measures()

                        If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT Then
                            measurePerMonth.HeatEnergy = currentMeasureValue
                        ElseIf m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD Then
                            measurePerMonth.ColdEnergy = currentMeasureValue
                        End If
                        LastPeriodConsumptions.Add(CurrentReadingDateTime, measurePerMonth)
                    Else
                        measurePerMonth = LastPeriodConsumptions(CurrentReadingDateTime)
                        If m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.HEAT Then
                            measurePerMonth.HeatEnergy = currentMeasureValue
                        ElseIf m_SS_RR_S3_TelegramTypology = SS_RR_S3_TELEGRAM_TYPOLOGY.COLD Then
                            measurePerMonth.ColdEnergy = currentMeasureValue
                        End If

                    End If

                    byteIndex = byteIndex + 5

                End While
            End If

        Catch ex As Exception
            Return READ_MEASURE_RESULT.EXCEPTION
        End Try

        Return READ_MEASURE_RESULT.OK
    End Function

    ''' <summary>
    ''' Ignores the VIF and parses the text as a base-16 UInt16, so more than four significant hex
    ''' digits make Convert throw OverflowException.
    ''' </summary>
    Protected Function MeasureAsStringToUShort(valueOfMeasureAsString As String, VIFByte As MBUS_VIF_EUM) As UInt16
        Return Convert.ToUInt16(valueOfMeasureAsString, 16)
    End Function

    ''' <summary>
    ''' Holds one date's readings in the SS2 list. HeatEnergy and ColdEnergy are filled by separate
    ''' records or telegrams, and TotalVolume is set only by the short CI 7A parser.
    ''' </summary>
    Public Class CMaddalenaSS2Measures
        Public Property HeatEnergy As Double
        Public Property ColdEnergy As Double
        Public Property InpulsCounter1 As Double
        Public Property InpulsCounter2 As Double
        Public Property TotalVolume As Double
    End Class


End Class
