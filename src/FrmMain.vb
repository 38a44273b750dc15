' Decodes records read from the SKU2 table of a SQL database into DataTables, shows them in one
' grid and exports them as comma-separated files. There are three record kinds: index ending in
' four spaces or "0001", index ending in " 5", and index ending in " 6" or " 7". Every load
' follows the same path. A Leer method on the UI thread prepares fresh tables, checks that the
' database exists, fills a raw table with a query and starts a BackgroundWorker. That worker's
' DoWork calls the matching GetAll function. All three decoders read text fields through HexToStr
' and 4-byte little-endian numbers through ConvertPOSRHextoDec, and they report progress through
' the shared intPBvalue field. When a worker completes, its tables go to dtInf and dtMov, which
' CreaCSV and the export-all button write through DataTable_To_Text.
Imports System.ComponentModel
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net

Public Class FrmMain

    ''' <summary>
    ''' Server name typed in TxbSKUSvr; each Leer method copies it here before CheckDatabaseExists
    ''' and the connection string use it.
    ''' </summary>
    Public mStrSKUServer As String
    ''' <summary>
    ''' Built when the form object is created, while mStrSKUServer is still Nothing, so the server
    ''' part is empty here; LeerClientes, LeerGiftCards and LeerRewards rebuild it from the typed
    ''' server before querying.
    ''' </summary>
    Public mStrSKUConn As String = "Server= " & mStrSKUServer & " ;uid=sa;pwd=<password>;database=SKU;Connection Timeout=30"

    ''' <summary>
    ''' Lookup tables from BuildIndex, keyed by the text of a row's first column;
    ''' GetAllHouseAccounts uses idxHaData to find the companion "0001" row of each record, and
    ''' GetAllRewards uses idxRwMov to find the " 7" row matching each " 6" row.
    ''' </summary>
    Public idxHaData As Dictionary(Of String, DataRow)
    Public idxGCData As Dictionary(Of String, DataRow)
    Public idxRwData As Dictionary(Of String, DataRow)
    Public idxRwInf As Dictionary(Of String, DataRow)
    Public idxRwMov As Dictionary(Of String, DataRow)
    ''' <summary>
    ''' Scratch row that TryGetValue fills in GetAllHouseAccounts and GetAllRewards; it only lives
    ''' long enough to read column 1.
    ''' </summary>
    Public rwPlu As DataRow = Nothing
    ''' <summary>
    ''' Set by whichever worker's DoWork ran last and read by its RunWorkerCompleted handler, which
    ''' looks the tables up by the names "inf" and "mov".
    ''' </summary>
    Dim dsResult As DataSet
    Dim dsHaData As New DataSet
    Dim dtHaData As New DataTable
    Dim dtHaInf As New DataTable

    Dim dsGcData As New DataSet
    Dim dtGCInf As New DataTable
    Dim dtGCMov As New DataTable
    Dim dtGCData As New DataTable
    Dim dsRwData As New DataSet
    Dim dtRwMov As New DataTable
    Dim dtRwInf As New DataTable
    Dim dtRwData As New DataTable
    Dim lstHA As New Dictionary(Of String, String)
    ''' <summary>
    ''' Row counter written on the worker thread and read by the ProgressChanged handlers, which
    ''' ignore the value passed to ReportProgress and copy this field into ProgressBar1.
    ''' </summary>
    Dim intPBvalue As Integer
    Dim pbbol As Boolean = False
    ''' <summary>
    ''' Rows GetAllHouseAccounts walks: the main records that LeerClientes picks out of dtHaData.
    ''' LeerRewards also fills it, only to size the progress bar.
    ''' </summary>
    Dim foundRows As New DataTable
    ''' <summary>
    ''' dtInf and dtMov hold the "inf" and "mov" tables of the latest completed load. Each Leer
    ''' method first replaces them with empty tables, so until its worker completes there is nothing
    ''' to export.
    ''' </summary>
    Dim dtInf As New DataTable
    Dim dtMov As New DataTable
    Dim folderDialog As New FolderBrowserDialog
    ''' <summary>
    ''' Export folder, set by GetFolder and used by both export paths.
    ''' </summary>
    Dim strPath As String
    ''' <summary>
    ''' Set to 1, 2 or 3 by LeerClientes, LeerGiftCards or LeerRewards; CreaCSV uses it to pick the
    ''' file names.
    ''' </summary>
    Dim flagType As Integer
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Default server: this machine's host name with a named instance and TCP port 1433, in the
        ' "host\instance,port" form the SQL client accepts.
        TxbSKUSvr.Text = Dns.GetHostName() & "\SQLexpress,1433"
        ' CSV export stays disabled until a load has completed and filled dtInf.
        BtnCreaCsv.Enabled = False

    End Sub


    ''' <summary>
    ''' Runs on the BGWClients worker thread after LeerClientes has filled dtHaData and foundRows.
    ''' For each main record it decodes the hex text of the record and of its companion "0001" row
    ''' into fixed-width fields. It adds one dtHaInf row per main record, numbered from 1 in the id
    ''' column.
    ''' </summary>
    Public Function GetAllHouseAccounts(Optional strLada As String = "") As DataSet
        ' Any exception ends the loop silently; the rows decoded so far are still returned. A short
        ' record is padded to its layout, so it does not end the loop.
        Try
            ' Indexes every fetched row, main and companion alike, by its full SKU_INDEX so that a
            ' companion can be found by rebuilding its key.
            idxHaData = BuildIndex(dtHaData, 0)
            intPBvalue = 0
            BGWClients.ReportProgress(intPBvalue)
            Dim intId As Integer = 1
            Dim strInd As String
            Dim strValue As String
            Dim strCompanionValue As String
            Dim strInfo As String
            Dim strCtas As String
            For Each dr As DataRow In foundRows.Rows
                strInd = CStr(dr(0))
                ' The first two characters are the "16" prefix the query selected on; Trim then
                ' drops the four trailing spaces of a main key.
                strInd = strInd.Substring(2).Trim()
                ' Rebuilds the companion's key as "16", the number padded to 16 characters, then
                ' "0001". For number 1234 that is "161234", 12 spaces and "0001". A match needs
                ' the number to sit in a 16-character field of SKU_INDEX.
                Dim plukey As String = "16" & strInd.PadRight(16, " ") & "0001"
                If idxHaData.TryGetValue(plukey, rwPlu) Then
                    strCompanionValue = CStr(rwPlu(1))
                Else
                    ' With no companion row, 234 "20" pairs are used in its place; HexToStr turns
                    ' them into 234 spaces, so info2 and correo come out blank.
                    strCompanionValue = String.Join("", System.Linq.Enumerable.Repeat("20", 234))
                End If
                strValue = CStr(dr(1))
                ' HexToStr yields one character per hex pair and gives 234 spaces for bad hex;
                ' PadRight keeps every Substring below inside the string.
                strInfo = HexToStr(strValue).PadRight(234)
                strCtas = HexToStr(strCompanionValue).PadRight(234)

                Dim dtHaInfRow As DataRow = dtHaInf.NewRow
                ' id is text right-aligned to six characters: row 7 becomes five spaces and "7".
                ' Values longer than the width are not cut.
                dtHaInfRow(0) = intId.ToString.PadLeft(6, " ")
                ' Commas become spaces in every text field, so DataTable_To_Text writes these
                ' values without quotes. PadRight(10) widens short numbers but leaves longer ones
                ' whole.
                dtHaInfRow(1) = strInd.PadRight(10, " ").Replace(",", " ")
                ' Indexes follow PrepHaDataTables. Columns 2 nombre, 3 calle, 4 ciudad and 7 info1
                ' come from the first 96 characters of the main record, and 5 celular from
                ' characters 218 to 233. Columns 8 info2 and 6 correo come from the companion.
                ' Characters 96 to 217 of the main record are not read.
                dtHaInfRow(2) = strInfo.Substring(0, 24).Replace(",", " ")
                dtHaInfRow(3) = strInfo.Substring(24, 24).Replace(",", " ")
                dtHaInfRow(4) = strInfo.Substring(48, 24).Replace(",", " ")
                dtHaInfRow(7) = strInfo.Substring(72, 24).Replace(",", " ")
                ' strInfo holds at least 234 characters (218 + 16): a shorter record was padded
                ' with spaces, so its missing fields come out blank.
                dtHaInfRow(5) = strInfo.Substring(218, 16).Replace(",", " ")
                dtHaInfRow(8) = strCtas.Substring(0, 24).Replace(",", " ")
                ' strCtas was padded the same way, so it holds at least 64 characters.
                dtHaInfRow(6) = strCtas.Substring(24, 40).Replace(",", " ")
                dtHaInf.Rows.Add(dtHaInfRow)
                intId += 1
                intPBvalue += 1
                BGWClients.ReportProgress(intPBvalue)
            Next
        Catch ex As Exception

        End Try
        ' Adding a table that already belongs to a DataSet raises an exception, so
        ' PrepHaDataTables must make fresh dsHaData and dtHaInf before each run. The name "inf" is
        ' what BGWClients_RunWorkerCompleted looks up.
        dsHaData.Tables.Add(dtHaInf)
        Return dsHaData
    End Function

    ''' <summary>
    ''' Runs on the BGWGiftCards worker thread after LeerGiftCards has filled dtGCData. Each raw row
    ''' yields one dtGCInf row with four amounts and a date read from fixed offsets of the hex
    ''' record. It also yields one dtGCMov row per nonzero slot in the area starting at offset 88.
    ''' Offsets count hex characters, so 8 characters make one 4-byte field.
    ''' </summary>
    Public Function GetAllGiftCards() As DataSet
        Try
            idxGCData = BuildIndex(dtGCData, 0)
            intPBvalue = 0
            BGWGiftCards.ReportProgress(intPBvalue)
            Dim strInd As String
            Dim strValue As String
            Dim strDtRec As String
            Dim dSaldo As Decimal
            Dim dSaldoPrev As Decimal
            Dim dSaldoUlt As Decimal
            Dim dSaldocOut As Decimal
            Dim dAmount As Decimal
            Dim dFecha As Date
            Dim rwGCRow As DataRow
            Dim rwGCMovRow As DataRow
            Dim intcntr As Integer
            For Each dr As DataRow In dtGCData.Rows
                strValue = CStr(dr(0))
                ' The query already stripped the "16" prefix and the final "5", leaving a trailing
                ' space that Trim removes.
                strInd = strValue.Trim
                strValue = CStr(dr(1))
                ' Each amount is a 4-byte little-endian count of hundredths: "10270000" converts
                ' to 10000 and becomes 100.00. Decimal.TryParse sets dAmount to 0 when the text is
                ' not a number. A record shorter than 88 hex characters makes Substring throw,
                ' which ends the whole loop through the outer Catch.
                strDtRec = strValue.Substring(56, 8)
                strDtRec = ConvertPOSRHextoDec(strDtRec)
                Decimal.TryParse(strDtRec, dAmount)
                dAmount = dAmount / 100
                dSaldo = dAmount

                strDtRec = strValue.Substring(64, 8)
                strDtRec = ConvertPOSRHextoDec(strDtRec)
                Decimal.TryParse(strDtRec, dAmount)
                dAmount = dAmount / 100
                dSaldoPrev = dAmount

                strDtRec = strValue.Substring(72, 8)
                strDtRec = ConvertPOSRHextoDec(strDtRec)
                Decimal.TryParse(strDtRec, dAmount)
                dAmount = dAmount / 100
                dSaldoUlt = dAmount

                strDtRec = strValue.Substring(80, 8)
                strDtRec = ConvertPOSRHextoDec(strDtRec)
                Decimal.TryParse(strDtRec, dAmount)
                dAmount = dAmount / 100
                dSaldocOut = dAmount

                ' The date at offset 48 is read from its decimal text as digits 3-4 year, 5-6
                ' month and 7-8 day, so it must be eight digits long. Zero, shorter text or text
                ' that is not numeric falls back to today's date.
                strDtRec = strValue.Substring(48, 8)
                strDtRec = ConvertPOSRHextoDec(strDtRec)
                Try
                    If CInt(strDtRec) <> 0 Then
                        dFecha = DateSerial(CInt(strDtRec.Substring(2, 2)), CInt(strDtRec.Substring(4, 2)), CInt(strDtRec.Substring(6, 2)))
                    Else
                        dFecha = Date.Today
                    End If
                Catch ex As Exception
                    dFecha = Date.Today
                End Try
                rwGCRow = dtGCInf.NewRow
                rwGCRow("numero") = strInd.PadRight(16, " ")
                rwGCRow("saldo") = dSaldo
                rwGCRow("saldoPrevio") = dSaldoPrev
                rwGCRow("ultimoMov") = dSaldoUlt
                rwGCRow("cashout") = dSaldocOut
                ' Stored as text; in a .NET custom format the "/" is replaced by the current
                ' culture's date separator.
                rwGCRow("fechaAlta") = dFecha.ToString("yyyy/MM/dd")
                dtGCInf.Rows.Add(rwGCRow)
                ' Slots are 16 hex characters each, 8 for a date then 8 for an amount, at offsets
                ' 88, 104 and so on up to 424: 22 slots. A slot past the end of a shorter record
                ' throws inside the inner Try and is skipped, and the loop moves on to the next
                ' offset.
                intcntr = 88
                Do
                    Try
                        strDtRec = strValue.Substring(intcntr, 16)
                        Dim strDtSlot As String = ConvertPOSRHextoDec(strDtRec.Substring(0, 8))
                        Dim FechaDato As Date
                        ' FechaDato keeps its value between iterations, because VB does not reset
                        ' an uninitialised block variable. A slot dated 0 therefore reuses the
                        ' last date parsed in this call, or the default Date before any.
                        If CInt(strDtSlot) <> 0 Then
                            FechaDato = DateSerial(CInt(strDtSlot.Substring(2, 2)), CInt(strDtSlot.Substring(4, 2)), CInt(strDtSlot.Substring(6, 2)))
                        End If
                        Decimal.TryParse(ConvertPOSRHextoDec(strDtRec.Substring(8, 8)), dAmount)
                        ' Slots whose amount is 0 add no movement row.
                        If dAmount <> 0 Then
                            rwGCMovRow = dtGCMov.NewRow
                            rwGCMovRow("numero") = strInd.PadRight(16, " ")
                            rwGCMovRow("fecha") = FechaDato.ToString("yyyy/MM/dd")
                            rwGCMovRow("importe") = dAmount / 100
                            dtGCMov.Rows.Add(rwGCMovRow)
                        End If
                    Catch ex As Exception

                    End Try
                    intcntr += 16
                Loop While intcntr <= 424

                intPBvalue += 1
                BGWGiftCards.ReportProgress(intPBvalue)
            Next
        Catch ex As Exception

        End Try
        ' Table names "inf" and "mov" are what BGWGiftCards_RunWorkerCompleted looks up;
        ' PrepGCDataTables must have made fresh tables, as with the client tables.
        dsGcData.Tables.Add(dtGCInf)
        dsGcData.Tables.Add(dtGCMov)
        Return dsGcData
    End Function

    ''' <summary>
    ''' Runs on the BGWRewards worker thread after LeerRewards has filled dtRwData. It splits the
    ''' raw rows by their last character into customer rows (" 6") and account rows (" 7") and pairs
    ''' them by number. Each customer row gets one dtRwInf row with text fields and totals, plus one
    ''' dtRwMov row per nonzero slot of its account record. A customer with no account row gets zero
    ''' totals and no movements.
    ''' </summary>
    Public Function GetAllRewards() As DataSet
        Dim dtFilteredData As New DataTable
        Dim dtMovRewData As New DataTable
        Dim dtInfRewData As New DataTable
        Try
            ' Works on a copy, so trimming keys leaves dtRwData unchanged; Clone gives the two
            ' split tables the same columns with no rows.
            dtFilteredData = dtRwData.Copy
            dtMovRewData = dtRwData.Clone
            dtInfRewData = dtRwData.Clone

            For Each dtrow In dtFilteredData.Rows
                If dtrow.item(0).ToString.EndsWith("6") Then
                    ' TrimEnd removes only the trailing run of the type digit, and the space
                    ' before it stops the trim. So "1236 6" becomes "1236 " and then "1236",
                    ' keeping a number that ends in the same digit. Rows ending in any other
                    ' character are dropped.
                    dtrow.item(0) = dtrow.item(0).ToString.TrimEnd("6"c).Trim
                    dtInfRewData.ImportRow(dtrow)
                ElseIf dtrow.item(0).ToString.EndsWith("7") Then
                    dtrow.item(0) = dtrow.item(0).ToString.TrimEnd("7"c).Trim
                    dtMovRewData.ImportRow(dtrow)
                End If
            Next
            idxRwData = BuildIndex(dtRwData, 0)
            ' idxRwMov is keyed by the trimmed number, the same text strInd holds below, so each
            ' customer finds its account row. If two account rows share a number, BuildIndex keeps
            ' the later one.
            idxRwMov = BuildIndex(dtMovRewData, 0)
            idxRwInf = BuildIndex(dtInfRewData, 0)

            intPBvalue = 0
            BGWRewards.ReportProgress(intPBvalue)

            ' With no customer rows nothing is decoded and the returned tables stay empty.
            If dtInfRewData.Rows.Count > 0 Then

                Dim strInd As String
                Dim strCompanionValue As String
                Dim strInfo As String
                Dim dAmountToAdd As Decimal
                Dim dAmountToSubtract As Decimal
                Dim rwInfRow As DataRow
                For Each dr As DataRow In dtInfRewData.Rows
                    ' HexToStr gives 234 spaces for bad hex, so such a customer gets blank text
                    ' fields.
                    strInfo = HexToStr(dr(1)).PadRight(228)

                    strInd = CStr(dr(0))

                    If idxRwMov.TryGetValue(strInd, rwPlu) Then
                        strCompanionValue = CStr(rwPlu(1))
                    Else
                        ' Without an account row, 468 zeros are used, so both totals and every
                        ' slot convert to 0.
                        strCompanionValue = String.Join("", System.Linq.Enumerable.Repeat("00", 234))
                    End If
                    Try
                        ' Account record layout in hex characters: 0-7 total added, 8-15 total
                        ' subtracted, then the slots. For "10270000" and "E8030000", the totals
                        ' convert to 10000 and 1000, giving compras 100.00, canjes 10.00 and saldo
                        ' 90.00.
                        Decimal.TryParse(ConvertPOSRHextoDec(strCompanionValue.Substring(0, 8)), dAmountToAdd)
                    Catch ex As Exception

                    End Try
                    Try
                        Decimal.TryParse(ConvertPOSRHextoDec(strCompanionValue.Substring(8, 8)), dAmountToSubtract)
                    Catch ex As Exception

                    End Try

                    rwInfRow = dtRwInf.NewRow
                    rwInfRow("numero") = strInd.PadRight(16, " ")
                    ' Reward fields keep their commas, and DataTable_To_Text quotes those values
                    ' instead. A customer record shorter than 228 characters (216 + 12) was padded
                    ' with spaces, so its missing fields come out blank.
                    rwInfRow("nombre") = strInfo.Substring(0, 24)
                    rwInfRow("telefono") = strInfo.Substring(24, 24)
                    rwInfRow("calle") = strInfo.Substring(48, 24)
                    rwInfRow("ciudad") = strInfo.Substring(72, 24)
                    rwInfRow("correo") = strInfo.Substring(96, 48)
                    rwInfRow("persona1") = strInfo.Substring(144, 24)
                    rwInfRow("persona2") = strInfo.Substring(168, 24)
                    rwInfRow("nota1") = strInfo.Substring(192, 12)
                    rwInfRow("nota2") = strInfo.Substring(204, 12)
                    rwInfRow("nota3") = strInfo.Substring(216, 12)
                    rwInfRow("compras") = dAmountToAdd / 100
                    rwInfRow("canjes") = dAmountToSubtract / 100
                    rwInfRow("saldo") = (dAmountToAdd - dAmountToSubtract) / 100
                    dtRwInf.Rows.Add(rwInfRow)
                    Try
                        ' Slots here hold the amount first and the date second, the reverse of
                        ' gift-card slots. They sit at offsets 16, 32 and so on up to 240: 15
                        ' slots. dAmount is reset per slot, so a slot that throws adds no row.
                        Dim intcntr As Integer = 16
                        Dim strDate As String
                        Dim dAmount As Decimal
                        Dim dtDateParsed As Date = Nothing
                        Do
                            Try
                                dAmount = 0
                                ' strInfo is reused for the slot text; the customer fields were
                                ' already copied into rwInfRow above.
                                strInfo = strCompanionValue.Substring(intcntr, 16)
                                strDate = ConvertPOSRHextoDec(strInfo.Substring(8, 8))
                                ' A slot dated "0" reuses the last parsed date of this account;
                                ' before any date is parsed it holds the default Date, since the
                                ' Dim resets it for each account.
                                If strDate <> "0" Then
                                    dtDateParsed = DateSerial(CInt(strDate.Substring(2, 2)), CInt(strDate.Substring(4, 2)), CInt(strDate.Substring(6, 2)))
                                End If
                                Decimal.TryParse(ConvertPOSRHextoDec(strInfo.Substring(0, 8)), dAmount)
                            Catch ex As Exception

                            End Try
                            If dAmount <> 0 Then
                                Dim rwMovRow As DataRow = dtRwMov.NewRow
                                rwMovRow("numero") = strInd.PadRight(16, " ")
                                rwMovRow("fecha") = dtDateParsed.ToString("yyyy/MM/dd")
                                rwMovRow("importe") = dAmount / 100
                                dtRwMov.Rows.Add(rwMovRow)
                            End If
                            intcntr += 16

                        Loop While intcntr <= 240
                    Catch ex As Exception

                    End Try

                    ' LeerRewards set the progress maximum to the count of " 6" rows, which equals
                    ' the rows walked here.
                    intPBvalue += 1
                    BGWRewards.ReportProgress(intPBvalue)
                Next
            End If


        Catch ex As Exception

        End Try

        ' Same naming and freshness rule as the gift-card tables, here ensured by
        ' PrepRwDataTables.
        dsRwData.Tables.Add(dtRwInf)
        dsRwData.Tables.Add(dtRwMov)

        Return dsRwData

    End Function

    ''' <summary>
    ''' Turns 8 hex characters holding a 4-byte little-endian number into its decimal text. Reverse
    ''' reorders the byte pairs so the most significant comes first, and that reversed text picks
    ''' the branch. "10270000" reverses to "00002710" and yields "10000".
    ''' </summary>
    Public Function ConvertPOSRHextoDec(ByVal value As String, Optional wrd As Integer = 4)
        'ENTRADA: trabajar con 8 caracteres
        'SALIDA:  4 bytes (como hex) retornado como entero
        'Si la entrada comienza con F, es un valor negativo. 
        'En este caso primero se invierte el valor y luego se lo convierte a entero
        'Si no comienza con F, entonces es positivo. 
        'Entonces es necesario invertir y luego convertir a entero
        Dim revdata = Reverse(value)

        If revdata.StartsWith("F") Then
            ' The reversed text is read as a hex literal through Val and returned as decimal text
            ' through Long.
            revdata = CLng(Val("&H" & revdata)).ToString()
        Else
            Try
                ' This branch works on the original byte order. Convert.ToUInt32 reads it as a
                ' big-endian number and ReverseBytes swaps it, matching a read of the reversed
                ' text. Short input is padded with zeros on the right, which become the high bytes
                ' after the swap, so "1027" gives the same 10000 as "10270000". Text that is not
                ' hex, or longer than 8 digits, throws and yields "0".
                value = value.PadRight(8, "0")
                ' The UInteger is stored as decimal text; with no declared return type, callers
                ' receive an Object holding that String.
                revdata = ReverseBytes(Convert.ToUInt32(value, 16), 4)
            Catch ex As Exception
                revdata = "0"
            End Try

        End If

        Return revdata
    End Function
    ''' <summary>
    ''' Splits the text into two-character pairs from the left and reverses their order: "AABBCCDD"
    ''' becomes "DDCCBBAA". With odd length the last item is a single character, so "ABCDE" becomes
    ''' "ECDAB". The array size (Len-1)\2+1 equals the number of pairs.
    ''' </summary>
    Function Reverse(ByVal theString As String) As String
        Dim pairs() As String = New String((Len(theString) - 1) \ 2) {}
        Dim j As Integer

        For i As Integer = 1 To Len(theString) Step 2
            pairs(j) = Mid(theString, i, 2)
            j = j + 1
        Next

        Array.Reverse(pairs)
        Return String.Join("", pairs)
    End Function
    ''' <summary>
    ''' With wrd 4 it swaps all four bytes: &amp;H10270000 becomes &amp;H2710. With wrd 2 it moves
    ''' only the upper two bytes, swapped, into the low half: &amp;HAABBCCDD becomes &amp;HBBAA. Any
    ''' other wrd returns the value unchanged.
    ''' </summary>
    Function ReverseBytes(ByVal value As UInteger, Optional wrd As Integer = 4) As UInteger
        If wrd = 4 Then
            Return ((value And &HFFUI) << 24) Or ((value And &HFF00UI) << 8) Or ((value And &HFF0000UI) >> 8) Or ((value And &HFF000000UI) >> 24)
        ElseIf wrd = 2 Then
            Return ((value And &HFF0000UI) >> 8) Or ((value And &HFF000000UI) >> 24)
        Else
            Return value
        End If

    End Function
    ''' <summary>
    ''' Turns each pair of hex digits into the character with that code: "414200" gives "AB"
    ''' followed by a NUL, which is then made a space. Any bad pair, including a lone last digit,
    ''' discards what was decoded and returns 234 spaces.
    ''' </summary>
    Function HexToStr(ByVal Data As String) As String
        Dim S As String
        S = ""

        Try
            For i As Integer = 0 To Data.Length - 1 Step 2
                S &= ChrW(CInt("&H" & Data.Substring(i, 2)))
            Next
        Catch ex As Exception
            S = New String(" "c, 234)
        End Try
        S = S.Replace(ControlChars.NullChar, " "c)

        Return S
    End Function
    ''' <summary>
    ''' Looks the name up in master's sysdatabases through a parameterised query, so the name is
    ''' never pasted into the SQL text. Any failure returns False, including an unreachable server,
    ''' so callers show the same missing-database message for both.
    ''' </summary>
    Function CheckDatabaseExists(ByVal dataBase As String) As Boolean
        Dim tmpConn As String = "Data Source=" & mStrSKUServer & ";Initial Catalog=master;uid=sa;pwd=<password>;Connection Timeout=10"

        Dim sqlCheckDBQuery As String
        Dim result As Boolean = False

        sqlCheckDBQuery = "SELECT * FROM master.dbo.sysdatabases WHERE name = @name"

        Using cn As New SqlConnection(tmpConn)

            Try


                cn.Open()

                Using sqlCmd As New SqlCommand(sqlCheckDBQuery, cn)
                    sqlCmd.Parameters.AddWithValue("@name", dataBase)
                    Using reader As SqlDataReader = sqlCmd.ExecuteReader
                        result = reader.HasRows
                    End Using
                End Using

                cn.Close()

            Catch ex As Exception
                Return False 'Could not connect to Database
            End Try
        End Using

        Return result
    End Function
    ''' <summary>
    ''' Reads a delimited file, honouring quoted fields, into a DataTable of string columns. With
    ''' header True the first line names the columns and is not added as data. Otherwise the columns
    ''' are named Column_1 to Column_n from the first line's field count, and that line becomes the
    ''' first row.
    ''' </summary>
    Function Text_To_DataTable(ByVal path As String, ByVal delimiter As Char, ByVal header As Boolean) As DataTable
        Dim dt As DataTable = Nothing
        Using reader As New FileIO.TextFieldParser(path)

            reader.TextFieldType = FileIO.FieldType.Delimited
            reader.HasFieldsEnclosedInQuotes = True
            reader.SetDelimiters(delimiter)
            Dim items As String()
            Dim flag As Boolean = True

            Dim tempTable As New DataTable
            While reader.EndOfData = False
                items = reader.ReadFields()
                Try
                    If (flag = True) Then
                        If (header = True) Then
                            For Each column In items
                                tempTable.Columns.Add(New DataColumn(column, GetType(String)))
                            Next
                            flag = True
                        Else
                            Dim columnCount As Integer = items.Length
                            For i As Integer = 1 To columnCount
                                tempTable.Columns.Add(New DataColumn(String.Format("Column_{0}", i), GetType(String)))
                            Next
                            flag = False
                        End If
                    End If
                    If (flag = False) Then
                        tempTable.Rows.Add(items.ToArray)
                    End If
                    ' flag is True only while the first line is handled; clearing it here sends
                    ' every later line straight to Rows.Add.
                    flag = False
                Catch ex As FileIO.MalformedLineException
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While
            dt = tempTable.Copy
        End Using
        Return dt
    End Function
    ''' <summary>
    ''' Writes one line per row, optionally preceded by a line of column names, and overwrites any
    ''' existing file. Decimal columns get two decimals in the current culture, right-aligned in ten
    ''' characters: 1234.5 becomes "   1234.50". Other columns go through CStr. The writer is closed
    ''' in Finally, and errors still reach the caller.
    ''' </summary>
    Sub DataTable_To_Text(ByVal table As DataTable, ByVal filename As String, ByVal header As Boolean, ByVal sepChar As String)
        Dim writer As StreamWriter = Nothing
        Try
            writer = New StreamWriter(filename)
            Dim sep As String = ""
            Dim builder As StringBuilder = New StringBuilder

            If (header = True) Then
                For Each col As DataColumn In table.Columns
                    ' Column names are written as they are, without quoting.
                    builder.Append(sep).Append(col.ColumnName)
                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            End If

            For Each row As DataRow In table.Rows
                sep = ""
                builder = New StringBuilder
                For Each col As DataColumn In table.Columns
                    Dim strData As String
                    ' In a culture whose decimal separator is a comma, the formatted amount
                    ' contains the separator and is therefore quoted below.
                    If col.DataType = System.Type.GetType("System.Decimal") Then
                        strData = CDec(row(col.ColumnName)).ToString("F2")
                        strData = strData.PadLeft(10, " ")
                    Else
                        strData = CStr(row(col.ColumnName))


                    End If

                    ' Values containing the separator are wrapped in double quotes, and their own
                    ' double quotes are doubled.
                    If strData.Contains(sepChar) Then
                        builder.Append(sep).Append("""").Append(strData.Replace("""", """""")).Append("""")
                    Else
                        builder.Append(sep).Append(strData)
                    End If


                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            Next
        Finally
            If Not (writer Is Nothing) Then
                writer.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Maps the text of the chosen column to its row. A repeated key keeps the last row, since the
    ''' indexer overwrites where Add would throw.
    ''' </summary>
    Function BuildIndex(ByVal table As DataTable, ByVal keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        Dim idx As New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each row As DataRow In table.Rows
            idx(CStr(row(keyColumnIndex))) = row
        Next row
        Return idx
    End Function
    Private Sub BtnHaLeer_Click(sender As Object, e As EventArgs) Handles BtnHaLeer.Click
        LeerClientes()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread to prepare the BGWClients run. It records flagType 1, clears the
    ''' previous results, locks the load buttons and builds fresh tables. If the database exists, it
    ''' fetches the raw rows and starts the worker. The worker reads dtHaData and foundRows, so both
    ''' must be complete before RunWorkerAsync.
    ''' </summary>
    Sub LeerClientes()

        flagType = 1
        dtInf = New DataTable
        dtMov = New DataTable

        BtnGCLeer.Enabled = False
        BtnRwLeer.Enabled = False
        BtnHaLeer.Enabled = False
        DGVClients.DataSource = Nothing
        mStrSKUServer = TxbSKUSvr.Text

        ' The bar shows fixed steps out of 50 while preparing, then is reset to count decoded
        ' rows.
        ProgressBar1.Maximum = 50
        ProgressBar1.Value = 0
        PrepHaDataTables()
        ProgressBar1.Value = 10
        If CheckDatabaseExists("SKU") = False Then
            MsgBox("Base de datos no existe!")
            ' Only the load buttons are re-enabled; the worker never starts, so dtInf stays the
            ' empty table made above.
            BtnHaLeer.Enabled = True
            BtnGCLeer.Enabled = True
            BtnRwLeer.Enabled = True
            Exit Sub
        End If
        ProgressBar1.Value = 20
        mStrSKUConn = "Server= " & mStrSKUServer & " ;uid=sa;pwd=<password>;database=SKU;Connection Timeout=30"

        ' Style 2 of CONVERT turns the binary SKU_Record into hex text without a "0x" prefix, the
        ' form HexToStr and ConvertPOSRHextoDec read. Rows are kept whose index begins with "16"
        ' and ends in four spaces (main records) or "0001" (their companions).
        Dim strCmdMain As String = "SELECT [SKU_INDEX],CONVERT(VARCHAR(MAX),SKU_Record,2),[ID_INDEX] FROM dbo.SKU2 WHERE LEFT(SKU_INDEX,2) IN ('16') AND (RIGHT(SKU_INDEX,4) IN ('    ') OR RIGHT(SKU_INDEX,4) IN ('0001')) ORDER BY [SKU_INDEX]"

        Using cn As New SqlClient.SqlConnection(mStrSKUConn)
            Using cmd As New SqlClient.SqlCommand(strCmdMain, cn)
                cmd.CommandType = CommandType.Text
                ' Fill opens and closes the connection itself.
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dtHaData)
                End Using
            End Using
        End Using
        ProgressBar1.Value = 30

        ' Keeps the main records and leaves the "0001" rows to be reached through idxHaData.
        strCmdMain = "SKU_INDEX NOT LIKE '% 0001'"

        foundRows = New DataTable
        ' CopyToDataTable throws on an empty sequence, so it runs only when Select finds rows;
        ' otherwise foundRows stays empty and the worker adds nothing.
        If dtHaData.Select(strCmdMain).Length > 0 Then
            foundRows = dtHaData _
                .Select(strCmdMain) _
                .CopyToDataTable()
        End If

        ProgressBar1.Value = 0
        ProgressBar1.Maximum = foundRows.Rows.Count

        ' WorkerReportsProgress must be True before the run, or ReportProgress in the decoder
        ' throws.
        BGWClients.WorkerReportsProgress = True
        BGWClients.WorkerSupportsCancellation = True

        BGWClients.RunWorkerAsync()

    End Sub


    ''' <summary>
    ''' DoWork runs on a thread-pool thread and must not touch controls, which is why progress goes
    ''' through ReportProgress.
    ''' </summary>
    Private Sub BGWClients_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGWClients.DoWork
        dsResult = GetAllHouseAccounts()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread once DoWork returns. FormatoDgv runs before binding to set the
    ''' grid-wide settings. It runs again after binding, once the bound columns exist, so their
    ''' widths and formats apply.
    ''' </summary>
    Private Sub BGWClients_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWClients.RunWorkerCompleted

        ' The client load makes no "mov" table, so dtMov stays the empty table from LeerClientes
        ' and no movement file is written.
        dtInf = dsResult.Tables("inf")
        DGVClients.DataSource = Nothing
        FormatoDgv(DGVClients, Color.Yellow)
        DGVClients.DataSource = dtInf
        FormatoDgv(DGVClients, Color.Yellow)
        BtnGCLeer.Enabled = True
        BtnRwLeer.Enabled = True
        BtnHaLeer.Enabled = True
        BtnCreaCsv.Enabled = True
    End Sub

    Private Sub BGWClients_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BGWClients.ProgressChanged
        ProgressBar1.Value = intPBvalue
    End Sub
    ''' <summary>
    ''' Makes the grid read-only with full-row selection, colours alternate rows with colColor and
    ''' sizes known columns by name. The Contains checks skip columns the bound table lacks. Any
    ''' exception is swallowed, leaving the grid partly formatted.
    ''' </summary>
    Public Sub FormatoDgv(dgv1 As DataGridView, colColor As Color)
        Try
            dgv1.ReadOnly = True
            dgv1.AllowUserToAddRows = False
            dgv1.AllowUserToDeleteRows = True
            dgv1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv1.AllowUserToResizeColumns = True
            dgv1.AllowUserToResizeRows = False
            dgv1.AdvancedCellBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.None
            dgv1.AdvancedCellBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None
            dgv1.RowTemplate.ReadOnly = True
            dgv1.RowTemplate.Height = 18
            dgv1.RowTemplate.Resizable = DataGridViewTriState.False
            dgv1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dgv1.ColumnHeadersHeight = 18
            dgv1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgv1.ColumnHeadersVisible = True
            dgv1.RowHeadersVisible = False

            Dim altRowStyle As New DataGridViewCellStyle()

            altRowStyle.BackColor = colColor
            dgv1.AlternatingRowsDefaultCellStyle = altRowStyle

            If dgv1.Columns.Contains("id") Then dgv1.Columns("id").Width = 45
            If dgv1.Columns.Contains("num") Then dgv1.Columns("num").Width = 75
            If dgv1.Columns.Contains("nombre") Then dgv1.Columns("nombre").Width = 155
            If dgv1.Columns.Contains("calle") Then dgv1.Columns("calle").Width = 155
            If dgv1.Columns.Contains("ciudad") Then dgv1.Columns("ciudad").Width = 155
            If dgv1.Columns.Contains("celular") Then dgv1.Columns("celular").Width = 155
            If dgv1.Columns.Contains("correo") Then dgv1.Columns("correo").Width = 310
            If dgv1.Columns.Contains("info1") Then dgv1.Columns("info1").Width = 155
            If dgv1.Columns.Contains("info2") Then dgv1.Columns("info2").Width = 155

            If dgv1.Columns.Contains("numero") Then dgv1.Columns("numero").Width = 120
            If dgv1.Columns.Contains("saldo") Then dgv1.Columns("saldo").Width = 70
            If dgv1.Columns.Contains("saldoPrevio") Then dgv1.Columns("saldoPrevio").Width = 70
            If dgv1.Columns.Contains("ultimoMov") Then dgv1.Columns("ultimoMov").Width = 70
            If dgv1.Columns.Contains("cashout") Then dgv1.Columns("cashout").Width = 70
            If dgv1.Columns.Contains("fechaAlta") Then dgv1.Columns("fechaAlta").Width = 80

            If dgv1.Columns.Contains("telefono") Then dgv1.Columns("telefono").Width = 155
            If dgv1.Columns.Contains("persona1") Then dgv1.Columns("persona1").Width = 155
            If dgv1.Columns.Contains("persona2") Then dgv1.Columns("persona2").Width = 155
            If dgv1.Columns.Contains("nota1") Then dgv1.Columns("nota1").Width = 90
            If dgv1.Columns.Contains("nota2") Then dgv1.Columns("nota2").Width = 90
            If dgv1.Columns.Contains("nota3") Then dgv1.Columns("nota3").Width = 90
            If dgv1.Columns.Contains("compras") Then dgv1.Columns("compras").Width = 70
            If dgv1.Columns.Contains("canjes") Then dgv1.Columns("canjes").Width = 70
            If dgv1.Columns.Contains("puntos") Then dgv1.Columns("puntos").Width = 70
            ' "N2" shows two decimals with group separators in the grid only; the CSV uses its own
            ' F2 format.
            If dgv1.Columns.Contains("saldo") Then dgv1.Columns("saldo").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("saldoPrevio") Then dgv1.Columns("saldoPrevio").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("ultimoMov") Then dgv1.Columns("ultimoMov").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("cashout") Then dgv1.Columns("cashout").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("compras") Then dgv1.Columns("compras").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("canjes") Then dgv1.Columns("canjes").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("puntos") Then dgv1.Columns("puntos").DefaultCellStyle.Format = "N2"

            If dgv1.Columns.Contains("saldo") Then dgv1.Columns("saldo").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("saldoPrevio") Then dgv1.Columns("saldoPrevio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("ultimoMov") Then dgv1.Columns("ultimoMov").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("cashout") Then dgv1.Columns("cashout").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("fechaAlta") Then dgv1.Columns("fechaAlta").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("compras") Then dgv1.Columns("compras").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("canjes") Then dgv1.Columns("canjes").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("puntos") Then dgv1.Columns("puntos").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dgv1.ClearSelection()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnCreaCsv_Click(sender As Object, e As EventArgs) Handles BtnCreaCsv.Click
        CreaCSV()
    End Sub
    ''' <summary>
    ''' Exports the last completed load to the folder chosen in GetFolder. flagType picks the names:
    ''' one file for type 1, plus a movement file for types 2 and 3, written only when dtMov has
    ''' rows. ChkCol decides whether a header line is written.
    ''' </summary>
    Sub CreaCSV()

        If dtInf.Rows.Count > 0 Then
            If GetFolder() Then

                Dim strFile As String = String.Empty

                Dim strFile2 As String = String.Empty
                Dim strmsg As String = String.Empty
                Select Case flagType
                    Case 1
                        strFile = "Clientes.csv"
                        strmsg = "Clientes"
                    Case 2
                        strFile = "Giftcards.csv"
                        strmsg = "Giftcards"
                        strFile2 = "GifcardsMovs.csv"
                    Case 3

                        strFile = "Rewards.csv"
                        strmsg = "Rewards"
                        strFile2 = "RewardsMovs.csv"
                End Select

                ' Existing files with these names are overwritten.
                DataTable_To_Text(dtInf, strPath & "\" & strFile, ChkCol.Checked, ",")
                If dtMov.Rows.Count > 0 Then DataTable_To_Text(dtMov, strPath & "\" & strFile2, ChkCol.Checked, ",")

                MsgBox("Proceso Completado!" & vbCrLf & vbCrLf & "Archivo " & strFile & " exportado en: " & strPath, MsgBoxStyle.Information, "Exportar " & strmsg)
            Else
                MsgBox("Proceso Cancelado!", MsgBoxStyle.Exclamation, "Exportar Archivo")
            End If

        Else
            MsgBox("No hay datos a exportar!", MsgBoxStyle.Exclamation, "Exportar Archivo")
        End If
    End Sub
    ''' <summary>
    ''' Ensures the default export folder exists and opens the folder dialog there. On OK it stores
    ''' the chosen folder in strPath and returns True. On cancel it returns False, and strPath is
    ''' left at the default folder.
    ''' </summary>
    Function GetFolder() As Boolean

        Dim retValue As Boolean = False
        Dim directoryFolder As String = ""

        strPath = "C:\SybeDex\Pdv\Archivos\"

        ' CreateDirectory does nothing when the folder exists and creates missing parent folders.
        System.IO.Directory.CreateDirectory(strPath)

        folderDialog.Reset()
        folderDialog.RootFolder = Environment.SpecialFolder.Desktop
        folderDialog.SelectedPath = strPath
        folderDialog.ShowNewFolderButton = True
        Dim resultFolder = folderDialog.ShowDialog()

        If resultFolder = DialogResult.OK Or resultFolder = DialogResult.Yes Then
            directoryFolder = folderDialog.SelectedPath
            retValue = True
        Else
            Return False

        End If

        strPath = directoryFolder
        Return retValue
    End Function
    ''' <summary>
    ''' Same sequence as LeerClientes, with flagType 2, PrepGCDataTables and BGWGiftCards. The whole
    ''' raw table is decoded, so the progress maximum is its row count.
    ''' </summary>
    Sub LeerGiftCards()

        flagType = 2
        dtInf = New DataTable
        dtMov = New DataTable

        BtnGCLeer.Enabled = False
        BtnRwLeer.Enabled = False
        BtnHaLeer.Enabled = False
        DGVClients.DataSource = Nothing
        mStrSKUServer = TxbSKUSvr.Text

        ProgressBar1.Maximum = 50
        ProgressBar1.Value = 0
        PrepGCDataTables()
        ProgressBar1.Value = 10
        If CheckDatabaseExists("SKU") = False Then
            MsgBox("Base de datos no existe!")
            BtnHaLeer.Enabled = True
            BtnGCLeer.Enabled = True
            BtnRwLeer.Enabled = True
            Exit Sub
        End If
        ProgressBar1.Value = 20
        mStrSKUConn = "Server= " & mStrSKUServer & " ;uid=sa;pwd=<password>;database=SKU;Connection Timeout=30"

        ' The SELECT strips the "16" prefix and the last character from the index, so the number
        ' returns with a trailing space. Only rows ending in " 5" are read.
        Dim strCmdMain As String = "SELECT REVERSE(SUBSTRING(REVERSE(SUBSTRING([SKU_INDEX],3,9999)),2,9999)) AS [SKU_INDEX],CONVERT(VARCHAR(MAX),SKU_Record,2),[ID_INDEX] FROM dbo.SKU2 WHERE LEFT(SKU_INDEX,2) IN ('16') AND RIGHT(SKU_INDEX,2) IN (' 5') ORDER BY [SKU_INDEX]"

        Using cn As New SqlClient.SqlConnection(mStrSKUConn)
            Using cmd As New SqlClient.SqlCommand(strCmdMain, cn)
                cmd.CommandType = CommandType.Text
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dtGCData)
                End Using
            End Using
        End Using
        ProgressBar1.Value = 30

        ProgressBar1.Value = 0
        ProgressBar1.Maximum = dtGCData.Rows.Count

        BGWGiftCards.WorkerReportsProgress = True
        BGWGiftCards.WorkerSupportsCancellation = True

        BGWGiftCards.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Makes new raw and result tables so a repeated load starts empty. All columns are text, and
    ''' their order defines the indexes GetAllHouseAccounts writes to.
    ''' </summary>
    Private Sub PrepHaDataTables()
        dsHaData = New DataSet
        dtHaData = New DataTable

        dtHaInf = New DataTable
        dtHaInf.TableName = "inf"
        dtHaInf.Columns.Add("id", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("num", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("nombre", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("calle", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("ciudad", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("celular", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("correo", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("info1", System.Type.GetType("System.String"))
        dtHaInf.Columns.Add("info2", System.Type.GetType("System.String"))


    End Sub
    ''' <summary>
    ''' The id columns auto-increment from 1, so the decoder never sets them and each table numbers
    ''' its own rows.
    ''' </summary>
    Private Sub PrepGCDataTables()
        dsGcData = New DataSet
        dtGCData = New DataTable

        dtGCInf = New DataTable
        dtGCInf.TableName = "inf"
        dtGCInf.Columns.Add("id", System.Type.GetType("System.Int32"))
        dtGCInf.Columns.Add("numero", System.Type.GetType("System.String"))
        dtGCInf.Columns.Add("saldo", System.Type.GetType("System.Decimal"))
        dtGCInf.Columns.Add("saldoPrevio", System.Type.GetType("System.Decimal"))
        dtGCInf.Columns.Add("ultimoMov", System.Type.GetType("System.Decimal"))
        dtGCInf.Columns.Add("cashout", System.Type.GetType("System.Decimal"))
        dtGCInf.Columns.Add("fechaAlta", System.Type.GetType("System.String"))
        dtGCInf.Columns("id").AutoIncrement = True
        dtGCInf.Columns("id").AutoIncrementSeed = 1
        dtGCInf.Columns("id").AutoIncrementStep = 1
        dtGCMov = New DataTable
        dtGCMov.TableName = "mov"
        dtGCMov.Columns.Add("id", System.Type.GetType("System.Int32"))
        dtGCMov.Columns.Add("numero", System.Type.GetType("System.String"))
        dtGCMov.Columns.Add("fecha", System.Type.GetType("System.String"))
        dtGCMov.Columns.Add("importe", System.Type.GetType("System.Decimal"))
        ' "Id" finds the "id" column because DataColumnCollection falls back to a case-insensitive
        ' name match.
        dtGCMov.Columns("Id").AutoIncrement = True
        dtGCMov.Columns("Id").AutoIncrementSeed = 1
        dtGCMov.Columns("Id").AutoIncrementStep = 1

    End Sub
    ''' <summary>
    ''' GetAllRewards fills these columns by name, so their order only sets the order in the grid
    ''' and in the CSV.
    ''' </summary>
    Private Sub PrepRwDataTables()
        dsRwData = New DataSet
        dtRwData = New DataTable
        dtRwInf = New DataTable
        dtRwInf.TableName = "inf"
        dtRwInf.Columns.Add("id", System.Type.GetType("System.Int32"))
        dtRwInf.Columns.Add("numero", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("compras", System.Type.GetType("System.Decimal"))
        dtRwInf.Columns.Add("canjes", System.Type.GetType("System.Decimal"))
        dtRwInf.Columns.Add("saldo", System.Type.GetType("System.Decimal"))

        dtRwInf.Columns.Add("nombre", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("telefono", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("calle", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("ciudad", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("correo", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("persona1", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("persona2", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("nota1", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("nota2", System.Type.GetType("System.String"))
        dtRwInf.Columns.Add("nota3", System.Type.GetType("System.String"))

        dtRwInf.Columns("id").AutoIncrement = True
        dtRwInf.Columns("id").AutoIncrementSeed = 1
        dtRwInf.Columns("id").AutoIncrementStep = 1

        dtRwMov = New DataTable
        dtRwMov.TableName = "mov"
        dtRwMov.Columns.Add("id", System.Type.GetType("System.Int32"))
        dtRwMov.Columns.Add("numero", System.Type.GetType("System.String"))
        dtRwMov.Columns.Add("fecha", System.Type.GetType("System.String"))
        dtRwMov.Columns.Add("importe", System.Type.GetType("System.Decimal"))
        dtRwMov.Columns("Id").AutoIncrement = True
        dtRwMov.Columns("Id").AutoIncrementSeed = 1
        dtRwMov.Columns("Id").AutoIncrementStep = 1

    End Sub

    Private Sub BtnGCLeer_Click(sender As Object, e As EventArgs) Handles BtnGCLeer.Click
        LeerGiftCards()

    End Sub

    Private Sub BGWGiftCards_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWGiftCards.DoWork
        dsResult = GetAllGiftCards()
    End Sub

    Private Sub BGWGiftCards_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWGiftCards.ProgressChanged
        ProgressBar1.Value = intPBvalue

    End Sub

    ''' <summary>
    ''' Unlike the client handler, this one also takes the "mov" table, which CreaCSV and the
    ''' export-all button write as the movement file.
    ''' </summary>
    Private Sub BGWGiftCards_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWGiftCards.RunWorkerCompleted
        dtInf = dsResult.Tables("inf")
        dtMov = dsResult.Tables("mov")

        DGVClients.DataSource = Nothing
        FormatoDgv(DGVClients, Color.GreenYellow)
        DGVClients.DataSource = dtInf
        FormatoDgv(DGVClients, Color.GreenYellow)

        BtnGCLeer.Enabled = True
        BtnRwLeer.Enabled = True
        BtnHaLeer.Enabled = True
        BtnCreaCsv.Enabled = True

    End Sub

    ''' <summary>
    ''' Builds the whole file in memory, one line per row with no header. Each value passes through
    ''' WriteCSVLine and is followed by Sep. Remove drops the separator after the last field, which
    ''' assumes Sep is one character. File.WriteAllText replaces any existing file.
    ''' </summary>
    Private Sub dt_To_CSV(getdata As DataTable, strFilename As String, Sep As String)
        ' Create the CSV file to which grid data will be exported.

        Dim builder As New StringBuilder


        For Each row As DataRow In getdata.Rows
            For Each col As DataColumn In getdata.Columns
                builder.Append(WriteCSVLine(row(col.ColumnName).ToString, Sep) & Sep)

            Next
            builder.Remove(builder.Length - 1, 1)

            builder.AppendLine()
        Next

        File.WriteAllText(strFilename, builder.ToString())

    End Sub

    ''' <summary>
    ''' Quotes a value only when it contains the separator's first character, and doubles inner
    ''' quotes only in that case. So a,b comes back wrapped in double quotes, while a value with
    ''' quotes but no separator is returned unchanged. An empty Sep makes AscW throw, and the Catch
    ''' returns an empty string.
    ''' </summary>
    Shared Function WriteCSVLine(input As String, Sep As String) As String

        Try

            If input Is Nothing Then
                Return String.Empty
            End If

            Dim sepCode As Integer = AscW(Sep)
            Dim mustDoubleQuotes As Boolean = False
            Dim mustQuote As Boolean = False

            ' check for characters that might need quoting

            For Each c As Char In input
                If c = ControlChars.Quote Then
                    mustDoubleQuotes = True
                ElseIf c = ChrW(sepCode) Then
                    mustQuote = True
                End If
                ' Once both are found, neither flag can change, so scanning stops.
                If mustQuote AndAlso mustDoubleQuotes Then Exit For
            Next

            If mustDoubleQuotes AndAlso mustQuote Then
                ' quote the value and replace occurrences of " by ""
                input = input.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
            End If

            If mustQuote Then
                Return ControlChars.Quote & input & ControlChars.Quote
            Else
                Return input
            End If

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Clone copies the columns without rows, so fechaAlta's type can still change before the rows
    ''' are imported. dtInf must have a fechaAlta column, as only the gift-card table does;
    ''' otherwise Columns returns Nothing and the assignment throws.
    ''' </summary>
    Sub PrepDtInf()
        Dim dtExpInf As DataTable = dtInf.Clone
        dtExpInf.Columns("fechaAlta").DataType = System.Type.GetType("System.String")
        For Each dr As DataRow In dtInf.Rows
            dtExpInf.ImportRow(dr)
        Next
    End Sub

    Private Sub BtnRwLeer_Click(sender As Object, e As EventArgs) Handles BtnRwLeer.Click
        LeerRewards()

    End Sub
    ''' <summary>
    ''' Same sequence as LeerClientes, with flagType 3, PrepRwDataTables and BGWRewards.
    ''' </summary>
    Sub LeerRewards()

        flagType = 3
        dtInf = New DataTable
        dtMov = New DataTable

        BtnGCLeer.Enabled = False
        BtnRwLeer.Enabled = False
        BtnHaLeer.Enabled = False
        DGVClients.DataSource = Nothing
        mStrSKUServer = TxbSKUSvr.Text

        ProgressBar1.Maximum = 50
        ProgressBar1.Value = 0
        PrepRwDataTables()
        ProgressBar1.Value = 10
        If CheckDatabaseExists("SKU") = False Then
            MsgBox("Base de datos no existe!")
            BtnHaLeer.Enabled = True
            BtnGCLeer.Enabled = True
            BtnRwLeer.Enabled = True
            Exit Sub
        End If
        ProgressBar1.Value = 20
        mStrSKUConn = "Server= " & mStrSKUServer & " ;uid=sa;pwd=<password>;database=SKU;Connection Timeout=30"

        ' This SELECT strips only the "16" prefix and keeps " 6" or " 7" at the end, so
        ' GetAllRewards can split the rows by type.
        Dim strCmdMain As String = "SELECT REVERSE(SUBSTRING(REVERSE(SUBSTRING([SKU_INDEX],3,9999)),1,9999)) AS [SKU_INDEX],CONVERT(VARCHAR(MAX),SKU_Record,2),[ID_INDEX] FROM dbo.SKU2 WHERE LEFT(SKU_INDEX,2) IN ('16') AND (RIGHT(SKU_INDEX,2) IN (' 6') OR RIGHT(SKU_INDEX,2) IN (' 7')) ORDER BY [SKU_INDEX]"

        Using cn As New SqlClient.SqlConnection(mStrSKUConn)
            Using cmd As New SqlClient.SqlCommand(strCmdMain, cn)
                cmd.CommandType = CommandType.Text
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dtRwData)
                End Using
            End Using
        End Using
        ProgressBar1.Value = 30

        ' foundRows only sizes the progress bar here: it counts the " 6" rows, one per step
        ' GetAllRewards reports.
        strCmdMain = "SKU_INDEX LIKE '% 6'"
        foundRows = New DataTable
        If dtRwData.Select(strCmdMain).Length > 0 Then
            foundRows = dtRwData _
                .Select(strCmdMain) _
                .CopyToDataTable()
        End If

        ProgressBar1.Value = 40

        ProgressBar1.Maximum = foundRows.Rows.Count
        ProgressBar1.Value = 0

        BGWRewards.WorkerReportsProgress = True
        BGWRewards.WorkerSupportsCancellation = True

        BGWRewards.RunWorkerAsync()
    End Sub

    Private Sub BGWRewards_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGWRewards.DoWork
        dsResult = GetAllRewards()
    End Sub

    Private Sub BGWRewards_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BGWRewards.ProgressChanged
        ProgressBar1.Value = intPBvalue
    End Sub

    Private Sub BGWRewards_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWRewards.RunWorkerCompleted
        dtInf = dsResult.Tables("inf")
        dtMov = dsResult.Tables("mov")

        DGVClients.DataSource = Nothing
        FormatoDgv(DGVClients, Color.LightCyan)
        DGVClients.DataSource = dtInf
        FormatoDgv(DGVClients, Color.LightCyan)
        BtnGCLeer.Enabled = True
        BtnRwLeer.Enabled = True
        BtnHaLeer.Enabled = True
        BtnCreaCsv.Enabled = True
    End Sub

    ''' <summary>
    ''' Asks for a folder once, then loads and exports each kind in turn, one load at a time. An
    ''' empty result deletes any file of that name in the folder, so no older export of that name
    ''' remains beside the new ones.
    ''' </summary>
    Private Sub BtnCreaCsvAll_Click(sender As Object, e As EventArgs) Handles BtnCreaCsvAll.Click
        Dim strFile As String = String.Empty

        Dim strmsg As String = String.Empty
        Dim strFile2 As String = String.Empty
        If GetFolder() Then
            '------ CLIENTES -------------

            LeerClientes()
            ' DoEvents lets the UI thread process the worker's progress and completion messages.
            ' RunWorkerCompleted runs during this loop and sets dtInf before the export below
            ' reads it. If the database check failed, the worker never started, the loop ends at
            ' once and dtInf is the empty table from LeerClientes.
            While BGWClients.IsBusy
                Application.DoEvents()
            End While

            strFile = "Clientes.csv"

            If dtInf.Rows.Count > 0 Then
                DataTable_To_Text(dtInf, strPath & "\" & strFile, ChkCol.Checked, ",")

            Else
                Try
                    ' File.Delete does not throw for a file that does not exist; the Catch covers
                    ' other failures such as a locked file or a missing folder.
                    File.Delete(strPath & "\" & strFile)
                Catch ex As Exception

                End Try
            End If

            '------ GIFCARDS -------------
            LeerGiftCards()
            While BGWGiftCards.IsBusy
                Application.DoEvents()
            End While

            strFile = "Giftcards.csv"
            strFile2 = "GifcardsMovs.csv"

            If dtInf.Rows.Count > 0 Then
                DataTable_To_Text(dtInf, strPath & "\" & strFile, ChkCol.Checked, ",")
            Else
                Try
                    File.Delete(strPath & "\" & strFile)
                Catch ex As Exception

                End Try
            End If

            If dtMov.Rows.Count > 0 Then
                DataTable_To_Text(dtMov, strPath & "\" & strFile2, ChkCol.Checked, ",")
            Else
                Try
                    File.Delete(strPath & "\" & strFile2)
                Catch ex As Exception

                End Try
            End If

            '------ REWARDS ---------------
            LeerRewards()
            While BGWRewards.IsBusy
                Application.DoEvents()
            End While

            strFile = "Rewards.csv"
            strFile2 = "RewardsMovs.csv"

            If dtInf.Rows.Count > 0 Then
                DataTable_To_Text(dtInf, strPath & "\" & strFile, ChkCol.Checked, ",")
            Else
                Try
                    File.Delete(strPath & "\" & strFile)
                Catch ex As Exception

                End Try
            End If

            If dtMov.Rows.Count > 0 Then
                DataTable_To_Text(dtMov, strPath & "\" & strFile2, ChkCol.Checked, ",")
            Else
                Try
                    File.Delete(strPath & "\" & strFile2)
                Catch ex As Exception

                End Try
            End If


            ' Clears the grid, which still shows the rewards rows from the last load.
            DGVClients.DataSource = Nothing
            MsgBox("Proceso Completado!" & vbCrLf & vbCrLf & "Archivos creados en: " & strPath, MsgBoxStyle.Information, "Exportar Archivos")
        Else
            DGVClients.DataSource = Nothing
            MsgBox("Proceso Cancelado!", MsgBoxStyle.Exclamation, "Exportar Archivos")
        End If


    End Sub


End Class
