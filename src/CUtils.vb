Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class CUtils

    ''' <summary>
    ''' Concatena i byte per formare un intero secondo la notazione come in modbus:
    ''' MSB concatenato a LSB. Presuppone interi in complemento a 2.
    ''' </summary>
    ''' <param name="u8msb">È il byte più significativo ("most significant byte")</param>
    ''' <param name="u8lsb">È il byte meno significativo ("least significant byte")</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertBytesToInt16(ByVal u8msb As Byte, ByVal u8lsb As Byte) As Int16

        Dim u16msb As Integer = u8msb
        Dim u16lsb As Integer = u8lsb
        Dim res As Integer = (u16msb * 256) + u16lsb

        ' Converte un numero a segno
        If u16msb >= 128 And u16msb <= 255 Then
            ' Two's complement: when the top bit is set the value is res - 65536. For example
            ' 0xFF,0xFE gives 65534 and then -2.
            res = -(65535 - res + 1)
        End If

        If res > 32767 Then
            Return Int16.MaxValue
        ElseIf (res < -32768) Then
            Return Int16.MaxValue
        Else
            Return Convert.ToInt16(res)
        End If

    End Function

    ''' <summary>
    ''' Apre un file o un collegamento (http, mailto) con l'applicazione predefinita
    ''' </summary>
    ''' <param name="link"></param>
    ''' <remarks></remarks>
    Public Shared Sub ShellExecute(ByVal link As String)

        Try
            ' An existing file is opened with its associated application. Otherwise only http and
            ' mailto: links are started. Errors are shown in a message box and not rethrown.
            If My.Computer.FileSystem.FileExists(link) Then
                Dim proc As New Process()
                proc.StartInfo.FileName = link
                proc.StartInfo.UseShellExecute = True

                proc.StartInfo.RedirectStandardOutput = False
                proc.Start()
                proc.Dispose()
            ElseIf link.ToLower.StartsWith("http") OrElse link.ToLower.StartsWith("mailto:") Then
                System.Diagnostics.Process.Start(link)
            Else
                MsgBox("Collegamento non trovato!", MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Converts an Int16 value to a String containing the value as an Hex value
    ''' </summary>
    ''' <param name="value">Value to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Int16ToHexString(ByVal value As Int32) As String
        If value < 0 Then
            Return ""
        Else
            ' Hex gives uppercase digits with no padding, for example 255 gives "0xFF". Negative
            ' values give an empty string.
            Return "0x" & Hex(value)
        End If
    End Function

    ''' <summary>
    ''' Converts a string containing as an hex number into its integer Value
    ''' </summary>
    ''' <param name="value">String to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HexStringToInt(ByVal value As String) As Integer
        ' The "0x" prefix is matched case-insensitively. A null value throws here, before the
        ' empty check.
        If value.ToLower.StartsWith("0x") Then value = value.Substring(2)
        If String.IsNullOrEmpty(value) Then
            Return -1
        Else
            Try
                ' HexNumber accepts up to eight digits and wraps into the sign bit. "FFFFFFFF"
                ' therefore also returns -1, the same value used for empty or invalid text.
                Return Int32.Parse(value, NumberStyles.HexNumber)
            Catch ex As Exception
                Return -1
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sets the dateTime objects Hour, Minutes and seconds to zero
    ''' </summary>
    ''' <param name="value">Given date</param>
    ''' <returns>returns dateTime object with Housrs, minutes and seconds are set to zero</returns>
    ''' <remarks></remarks>
    Public Shared Function ResetTimeDate(ByVal value As DateTime) As DateTime
        ' The result has Kind Unspecified whatever the Kind of the input.
        Return New DateTime(value.Year, value.Month, value.Day)
    End Function

    ''' <summary>
    ''' Converts a string containing an Hex numeber into a Byte array
    ''' </summary>
    ''' <param name="value">String to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HexStringToByteArray(value As String) As Byte()
        Dim lst As New List(Of Byte)
        ' Reads two characters per byte. An odd-length string throws on the last character.
        For t As Integer = 0 To value.Length - 1 Step 2
            lst.Add(CByte(Int32.Parse(value.Substring(t, 2), System.Globalization.NumberStyles.HexNumber)))
        Next
        Return lst.ToArray
    End Function
    ''' <summary>
    ''' Converts a byte array into an Hex string
    ''' </summary>
    ''' <param name="array">Array bytes to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ByteArrayToHexString(ByVal array As Byte()) As String
        Dim sb As New StringBuilder
        If array Is Nothing OrElse array.Length = 0 Then Return ""
        For Each b As Byte In array
            ' "X2" keeps the leading zero, for example {0x0A, 0xFF} gives "0AFF".
            sb.Append(b.ToString("X2"))
        Next
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Elabora un file csv e lo carica parzialmente in una tabella (struttura) in memoria
    ''' </summary>
    ''' <param name="filename">Nome file del database da leggere</param>
    ''' <param name="dt">Tabella su cui fare il parse del file. Serve solo per la struttura e non per il contenuto</param>
    ''' <returns>True se il caricamento è andato a buon fine, false altrimenti</returns>
    ''' <remarks>Si assume che la prima riga del file csv sia l'intestazione delle colonne, ignorando quella presente nella
    ''' tabella dt.</remarks>
    Public Shared Function LoadCSVFileToDataTable(ByVal filename As String, ByRef dt As DataTable, Optional ByVal separator As Char = ","c) As Boolean

        Try
            ' Verifica che la struttura esista
            If IO.File.Exists(filename) = False Then Throw New Exception("File non trovato!")

            Dim rIndex As Integer = 0
            Dim cIndex As Integer = 0
            Dim cNumColumns As Integer

            Using sr As New StreamReader(filename)
                While sr.EndOfStream() = False
                    ' Split does not interpret quotes, so a field containing the separator becomes
                    ' two fields.
                    Dim row As String() = Split(sr.ReadLine, separator)
                    If rIndex = 0 Then
                        cNumColumns = row.Length
                        For cIndex = 0 To cNumColumns - 1
                            ' The first line gives the column names, all typed String. A duplicate
                            ' name throws, and the function returns False.
                            dt.Columns.Add(row(cIndex), GetType(String))
                        Next
                    Else
                        Dim dr As DataRow = dt.NewRow
                        For cIndex = 0 To cNumColumns - 1
                            ' A data line with fewer fields than the header throws. Extra fields
                            ' are ignored. Rows added before the failure stay in dt.
                            dr(cIndex) = row(cIndex)
                        Next
                        dt.Rows.Add(dr)
                    End If
                    rIndex += 1
                End While
                sr.Close()
            End Using

            Return True

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Salva una tabella di dati in formato testo all'interno di un file csv 
    ''' </summary>
    ''' <param name="dt">Tabella dei dati</param>
    ''' <param name="filename">Nome del file di salvataggio</param>
    ''' <param name="separator">per default è il carattere , (virgola)</param>
    ''' <returns>true se l'operazione e andata a buon fine altrimenti false</returns>
    ''' <remarks></remarks>
    Public Shared Function SaveDataTableToCSVFile(ByVal dt As DataTable, ByVal filename As String, Optional separator As Char = ","c) As Boolean

        Try

            Dim directoryName As String

            If File.Exists(filename) Then
                ' When the file already exists the old content is discarded. The directory is
                ' created only when the file is absent.
                File.Delete(filename)
            Else
                ' Verifica che la struttura esista
                directoryName = Path.GetDirectoryName(filename)
                If Not String.IsNullOrEmpty(directoryName) AndAlso My.Computer.FileSystem.DirectoryExists(directoryName) = False Then My.Computer.FileSystem.CreateDirectory(directoryName)
            End If

            Using sw As StreamWriter = IO.File.CreateText(filename)

                Dim lineVar As String = String.Empty

                ' Inserisce le intestazioni
                For Each column As DataColumn In dt.Columns
                    ' The header uses Caption, which can differ from ColumnName.
                    lineVar = lineVar & column.Caption
                    If Not dt.Columns.IndexOf(column) = dt.Columns.Count - 1 Then
                        lineVar = lineVar & separator
                    End If
                Next
                sw.WriteLine(lineVar)

                ' Inserisce le righe di valori
                For Each rowData As DataRow In dt.Rows
                    lineVar = String.Empty
                    For index As Integer = 0 To dt.Columns.Count - 1
                        ' Only a cell that is exactly "m³" is written as "mc". Values are written
                        ' without quoting or escaping.
                        If (rowData(index).ToString = "m³") Then
                            Dim value As String = "mc"
                            lineVar = lineVar & value
                        Else
                            lineVar = lineVar & rowData(index).ToString
                        End If
                        If index <> dt.Columns.Count - 1 Then
                            lineVar = lineVar & separator
                        End If
                    Next
                    sw.WriteLine(lineVar)
                Next

                ' Chiude lo stream
                sw.Close()

            End Using

            ' Operazione corretta
            Return True

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)

            ' Errore
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Elabora un file xls(x) e lo carica in un DataSet in memoria
    ''' </summary>
    ''' <param name="filename">Nome file Excel</param>
    ''' <returns>DataSet che contiene una tabella del nome del foglio di lavoro, se vi è almeno un dato al suo interno</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadExcelFile(ByVal filename As String) As DataSet


        ' Viene caricato da xls in quanto l'importazione  DA XLSX NON riesce a mantenere l'intestazione delle colonne
        ' ---------------------------------------------------------------------------------------------------------
        Dim dt As New DataSet
        ' HDR=NO makes the header row arrive as row 0, so it is handled by hand below. IMEX=1
        ' makes Jet read mixed-type columns as text.
        Dim connString As String = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=""{0}"";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1"";", filename)
        Dim conn As New OleDb.OleDbConnection

        Try

            conn = New OleDb.OleDbConnection(connString)
            conn.Open()

            Dim dtSet As New DataSet
            Dim dtSchema As DataTable = conn.GetSchema("Tables")
            Dim colonneIntestazioni As New List(Of String)

            ' Legge le intestazioni delle colonne
            ' --------------------------------------------------------------------------------
            For Each column As DataColumn In dtSchema.Columns
                colonneIntestazioni.Add(column.ColumnName)
            Next
            ' --------------------------------------------------------------------------------

            ' Legge tutte le pagine del foglio excel
            ' --------------------------------------------------------------------------------
            For Each Row As DataRow In dtSchema.Rows

                Dim tableName As String = Row("TABLE_NAME").ToString

                ' Analizza le tabelle riconosciute da Excel
                ' ----------------------------------------------------------------------------
                If tableName.EndsWith("_") Then Continue For
                ' ----------------------------------------------------------------------------

                Try

                    Dim queryExcel As New OleDb.OleDbDataAdapter("SELECT * FROM [" & tableName & "]", conn)
                    queryExcel.Fill(dtSet, tableName)

                    Dim table As DataTable = dtSet.Tables(tableName)

                    ' Memorizza gli item nella tabella
                    ' -------------------------------------------------------------------------
                    If table.Rows.Count > 0 Then

                        ' a. Modifica Intestazione colonne delle tabelle
                        ' -------------------------------------------------------------------------
                        For Each column As DataColumn In table.Columns
                            Dim val As Object = table.Rows(0)(column.Ordinal)
                            ' Empty header cells keep the provider's default column name. A
                            ' duplicate header name throws here, and the whole sheet is skipped by
                            ' the inner Catch.
                            If Not (val Is System.DBNull.Value) Then column.ColumnName = val.ToString
                        Next


                        Dim dtNew As DataTable = dtSet.Tables(tableName).Copy
                        ' Jet reports sheets with a trailing "$", for example "Sheet1$" becomes
                        ' "Sheet1".
                        dtNew.TableName = tableName.Replace("$", String.Empty)
                        dtNew.Clear()

                        ' Starts at 1 so that row 0, already used for the column names, is not
                        ' copied as data.
                        For sIndex As Integer = 1 To dtSet.Tables(tableName).Rows.Count - 1
                            dtNew.ImportRow(dtSet.Tables(tableName).Rows(sIndex))
                        Next

                        ' Sheets with no rows, or that failed to load, are left out of the
                        ' returned DataSet.
                        dt.Tables.Add(dtNew)

                    End If

                    table = Nothing

                Catch ex As Exception
                    ' errore nella pagina: viene ignorata
                End Try
            Next

        Catch ex As Exception

            MsgBox("La tabella non è nel formato previsto!", MsgBoxStyle.Critical)

        Finally
            conn.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Elimina ritorni a capo e punti e virgola da stringa
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TextToLine(ByVal str As String) As String
        ' CR is replaced first, so a CRLF pair becomes two spaces. For example "a" CRLF "b" gives
        ' "a  b". Semicolons become periods.
        Return str.Replace(Chr(13), " ").Replace(Chr(13) & Chr(10), " ").Replace(Chr(10), " ").Replace(vbNewLine, " ").Replace(";", ".")
    End Function

    ''' <summary>
    ''' Torna una stringa che contiene solo caratteri semplici e maiuscoli
    ''' </summary>
    ''' <param name="str">Stringa in esame</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StringToUpperSimpleChars(ByVal str As String) As String

        Dim newStr As New List(Of Byte)
        For Each c As Integer In str.ToUpper.Select(Function(ch) AscW(ch))
            ' Keeps only space, 0-9 and A-Z, judged on whole characters, so any other character is
            ' dropped.
            If (c = 32) OrElse (c > 47 AndAlso c < 58) OrElse (c > 64 AndAlso c < 91) Then newStr.Add(CByte(c))
        Next

        Dim strReturn As String = String.Empty
        ' Runs of spaces collapse to one and the ends are trimmed. For example "ab-c  d" gives
        ' "ABC D".
        For Each v As String In ASCIIEncoding.ASCII.GetString(newStr.ToArray).Split(" "c)
            If Not String.IsNullOrEmpty(v) Then strReturn &= " " & v.Trim
        Next

        Return strReturn.Trim

    End Function

    ''' <summary>
    ''' Sostituisce con "_" i caratteri non ammessi (: . ? / \)
    ''' </summary>
    ''' <param name="inputString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReplaceBudcharacters(ByVal inputString As String) As String

        Dim outputString As String = inputString
        Dim charToCheck() As Char = {":"c, "."c, "?"c, "/"c, "\"c}

        For cIndex As Integer = 0 To inputString.ToCharArray.Length - 1
            Dim strChar As Char = inputString.ToCharArray()(cIndex)
            If charToCheck.Contains(strChar) Then
                ' Every occurrence of the character is replaced at once. For example "a:b.c" gives
                ' "a_b_c".
                outputString = inputString.Replace(strChar, "_"c)
                inputString = outputString
            End If
        Next

        Return outputString

    End Function

    ''' <summary>
    ''' Converte un timestamp in un in data. Le date sono considerate con secoli nel primo decennio
    ''' del 2000, in quanto tale funzione è specifica per la lettura dei dati del contatore TMTC che
    ''' sono prodotti in date successive al 2000
    ''' </summary>
    ''' <param name="timestamp">TimeStamp </param>
    ''' <param name="DateValue">Variabile data</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertTMTCTimeStampToDate2(ByVal timestamp As SEUTILS.t_TIMESTAMP, ByRef DateValue As DateTime) As Boolean

        ' Richiama le funzioni
        Dim formatOne As String = "00"
        Dim tStr As String

        Try

            ' Converte i dati in Date 
            If timestamp.Day > 0 And timestamp.Month > 0 Then
                ' The year is an offset from 2000, for example 23 becomes "2023/mm/dd hh:mm:ss".
                tStr = (timestamp.Year + 2000).ToString & "/" & timestamp.Month.ToString(formatOne) & "/" & timestamp.Day.ToString(formatOne) & " " & timestamp.Hour.ToString(formatOne) & ":" & timestamp.Minute.ToString(formatOne) & ":" & timestamp.Second.ToString(formatOne)
                DateValue = CDate(tStr)
            Else
                DateValue = Date.MinValue
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Estrapola la versione della scheda HCA da una stringa
    ''' </summary>
    ''' <param name="inHcaFwAsString">stringa in ingresso nel cui formato prevede che la versione sia scritta con numeri e punto tra di loro: es "1.2.3", mentre i caratteri successivi sono ignorati</param>
    ''' <returns>Version object se il formato è riconosciuto valido, Nothing altrimenti</returns>
    ''' <remarks></remarks>
    Public Shared Function GetHCAFwAsVersionObjectByInstallationDataString(inHcaFwAsString As String) As Version
        Dim resultVersion As System.Version

        If String.IsNullOrEmpty(inHcaFwAsString) Then
            resultVersion = Nothing
        Else
            Dim versionMatch As RegularExpressions.Match

            ' The version is the leading "n.n.n", with parts of any width, as in "1.10.2". A string
            ' that does not open with it gives Nothing.
            versionMatch = RegularExpressions.Regex.Match(inHcaFwAsString, "^([0-9]+)\.([0-9]+)\.([0-9]+)")
            If versionMatch.Success Then
                resultVersion = New Version(CInt(versionMatch.Groups(1).Value), CInt(versionMatch.Groups(2).Value), CInt(versionMatch.Groups(3).Value))
            Else
                resultVersion = Nothing
            End If
        End If

        Return resultVersion
    End Function

    Public Shared Function GetChangeSeasonAt(ByVal day As Date, ByVal ResetDate As Date) As Date
        ' Returns the latest occurrence of ResetDate's month and day on or before day. For example
        ' day 2023-03-10 with reset 1 October gives 2022-10-01. A 29 February reset throws in
        ' non-leap years.
        If day.Month > ResetDate.Month OrElse (day.Month = ResetDate.Month AndAlso day.Day >= ResetDate.Day) Then
            Return New Date(day.Year, ResetDate.Month, ResetDate.Day)
        Else
            Return New Date(day.Year - 1, ResetDate.Month, ResetDate.Day)
        End If
    End Function

    ''' <summary>
    ''' Restituisce una data a partire da alcuni byte
    ''' </summary>
    ''' <param name="msb"></param>
    ''' <param name="lsb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateFromWord(msb As Byte, lsb As Byte) As DateTime
        Try

            ' Day is packed in bits 0-4, month in bits 5-8 and year since 2000 in bits 9-15. For
            ' example 0x2C,0x21 gives word 11297, which is day 1, month 1, year 22, so 2022-01-01.
            Dim word As Int32 = (CUShort(msb) << 8) Or lsb

            Dim day As Byte = CByte(word And 31) ' 0000 0000 0001 1111
            Dim month As Byte = CByte((word >> 5) And 15) ' 0000 0000 0000 1111
            Dim year As Byte = CByte((word >> 9) And 127) ' 0000 0000 0111 1111

            ' A zero or out-of-range day or month makes the Date constructor throw, so the caller
            ' gets Date.MinValue instead.
            Return New Date(2000 + year, month, day)

        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

End Class
