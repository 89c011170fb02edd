' Moves a device configuration between the connected device and a .cwt file, in two file formats.
' privReadNNConfig and privWriteNNConfig use a line-based text format: the reader sends cmdSCS and
' four cmdGD reads, then writes header lines, one hex line per memory block and 30 hex-encoded
' task lines; the writer parses those lines back and replays them with cmdGDW, cmdSCSW and
' cmdORGW. fromEpromToFile and fromFileToEprom use the XML format of CwtReaderWriter; both call
' SetEepromSize first so the Eprom_ range fields match the serial prefix, and both handle a second
' block, GPRS/P2P and SMS data only for "NG" serials. The text routines coordinate through the
' shared Busy flag and report failure by returning False, while the XML routines throw.
' DisposableSerialPort is a SerialPort that keeps its base stream so its Dispose can close that
' stream too.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class NaNoProtocol

    ''' <summary>
    ''' Read the configuration of NN device into a file .cwt
    ''' </summary>
    ''' <param name="strConfigDestinationFileNameWithPath">Insert the FileName of Configuration file to create</param>
    ''' <returns></returns>
    Private Function privReadNNConfig(ByVal strConfigDestinationFileNameWithPath As String) As Boolean
        ' Declared outside the Try so the Catch block can close a partly written file.
        Dim stmConfig As StreamWriter = Nothing
        Try
            ' Stays False on every early exit; only a completed file write sets True.
            privReadNNConfig = False

            Dim intCounter As Long, i As Long
            Dim strOpLinea, strOpString, strOpStringComment As String

            '>>>VARIABLES
            'strOpLinea = Espressione con * per creare un separatore
            'strOpString = Linea di RICHIESTA della macchina
            'strOpStringComment = Linea in cui verranno inseriti i Commenti

            Dim strData As String, StrConfig1 As String, StrConfig2 As String
            Dim stConfig As String, StrTarga As String, StrModello As String
            Dim StrOutMsg As String
            Dim strMacchina As String, strAllineato As String, strAllineato2 As String, strGotoLinea As String, StrCryptoMat As String
            Dim strSN As String, StrMemAdd As String, StrTasto As String
            Dim bytMsgID1 As Integer
            Dim bytMsgID2 As Integer

            Dim StrConfFileName As String
            Dim strConfigName As String
            Dim strMemoriaLetta As String
            Dim strTipoWTOrigineCrittatoEnc As String

            Dim Index As Integer
            Dim Matr_Lun_NR() As String

            'package version
            bytMsgID1 = 17
            bytMsgID2 = 13

            'Inizializzazioni
            strOpString = ""
            strMacchina = ""
            strOpLinea = ""
            strAllineato = ""
            strAllineato2 = ""
            strGotoLinea = ""
            strSN = ""
            StrMemAdd = ""
            strData = ""
            StrTarga = ""
            StrConfig1 = ""
            StrConfig2 = ""
            strTipoWTOrigineCrittatoEnc = ""
            strMemoriaLetta = ""
            strConfigName = ""
            strOpStringComment = ""
            Index = 0
            ' Holds 30 task entries, indices 0 to 29, matching the 30 task lines written at the
            ' end of the file.
            ReDim Matr_Lun_NR(29)
            StrOutMsg = ""
            stConfig = ""
            StrConfFileName = ""
            StrCryptoMat = ""
            StrTasto = ""
            StrModello = ""

            ' If another operation holds Busy, the function leaves at once, returning False with
            ' no message.
            If Busy Then Exit Function
            Busy = True

            'Pulizia campi
            strTipoWTOrigine = ""
            ' These are class fields rather than locals, so they are cleared here and refilled
            ' below.
            strTipoWTOrigineCrittato = ""
            strMemoriaLetta = ""
            strMemoriaCrittata = ""

            strMacchina = privDeviceSN
            strTipoWTOrigine = privDeviceType
            strTipoWTOrigineCrittato = Cripto("RenleRen", strTipoWTOrigine, "", True, bytMsgID1, bytMsgID2, "", "")
            ' An empty result from Cripto counts as a failure and goes to the generic error exit.
            If Len(strTipoWTOrigineCrittato) > 0 Then
                strTipoWTOrigineCrittatoEnc = ""
                For intCounter = 1 To Len(strTipoWTOrigineCrittato)
                    ' Each character becomes two uppercase hex digits: "A" has code 65 and gives
                    ' "41"; a character with code 10 gives "A", padded to "00A" and cut to "0A".
                    strTipoWTOrigineCrittatoEnc &= Microsoft.VisualBasic.Right("00" & Hex(Asc(Mid(strTipoWTOrigineCrittato, intCounter, 1))), 2)
                Next
                strTipoWTOrigineCrittato = strTipoWTOrigineCrittatoEnc

            Else
                GoTo ErrorMessage
            End If

            'Controllo del devicename
            'cmdSCS
            strOpString = cmdSCS(CommType, "", "")

            ' All 30 slots start empty so that slots not filled by the reply still produce a line
            ' in the file.
            For intCounter = 0 To 29
                Matr_Lun_NR(intCounter) = ""
            Next

            If Mid(strOpString, 1, 4) = "SCS," Then
                ' The reply after "SCS," is split on tabs into the matrCausali field; only the
                ' first 30 entries are copied and any beyond are dropped.
                matrCausali = Split(Mid(strOpString, 5), vbTab)

                For intCounter = 0 To UBound(matrCausali)
                    If intCounter < 30 Then
                        Matr_Lun_NR(intCounter) = matrCausali(intCounter)
                    End If
                Next
            Else
                GoTo ErrorMessage
            End If


            'cmdGD = FASCIA DI MEMORIA 0 DA LEGGERE 
            strOpString = cmdGD("H", "00000D", "000058", CommType, "", "")

            If Mid(strOpString, 1, 3) = "GD," Then
                ' Mid from position 4 with length Len-8 drops the three-character "GD," prefix and
                ' the last five characters of the reply; for a 20-character reply it keeps
                ' characters 4 to 15. Each block becomes "address,hexdata;" followed by the "@"
                ' separator.
                strMemoriaLetta = "00000D," & Mid(strOpString, 4, Len(strOpString) - 8) & ";@"
            Else
                GoTo ErrorMessage
            End If


            'cmdGD = FASCIA DI MEMORIA 1 DA LEGGERE 
            strOpString = cmdGD("H", "00004B", "000001", CommType, "", "")

            ' Same stripping as the first block; blocks are appended in the order they are read,
            ' which is also the order they are written back.
            If Mid(strOpString, 1, 3) = "GD," Then
                strMemoriaLetta = strMemoriaLetta & "00004B," & Mid(strOpString, 4, Len(strOpString) - 8) & ";@"
            Else
                GoTo ErrorMessage
            End If

            'cmdGD = DEVICING (EXT CONFIG)
            strOpString = cmdGD("H", "000144", "000005", CommType, "", "")

            If Mid(strOpString, 1, 3) = "GD," Then
                strMemoriaLetta = strMemoriaLetta & "000144," & Mid(strOpString, 4, Len(strOpString) - 8) & ";@"
            Else
                GoTo ErrorMessage
            End If

            'cmdGD = FLASHGTAB
            strOpString = cmdGD("H", "00014A", "000250", CommType, "", "")

            If Mid(strOpString, 1, 3) = "GD," Then
                strMemoriaLetta = strMemoriaLetta & "00014A," & Mid(strOpString, 4, Len(strOpString) - 8) & ";@"
            Else
                GoTo ErrorMessage
            End If

            ' Four blocks, each ending in "@", split into five parts with the last one empty, so
            ' the upper bound must be 4.
            Index = 4
            strMemoriaNonCrittata = Split(strMemoriaLetta, "@")

            If UBound(strMemoriaNonCrittata) <> Index Then GoTo ErrorMessage

            ' Device traffic ends here, so Busy is released before the file is written; a file
            ' error still reaches the Catch, which clears it again.
            Busy = False

            'Salva in File
            strConfigName = strConfigDestinationFileNameWithPath

            ' Adds the extension only when the name does not already end in .cwt in any letter
            ' case: "conf" becomes "conf.cwt", and "conf.CWT" is kept.
            If Mid(UCase(strConfigName), Len(strConfigName) - 3) <> ".CWT" Then strConfigName += ".cwt"

            ' File.CreateText overwrites an existing file of that name.
            stmConfig = File.CreateText(strConfigName)

            'Scrive l'intestazione del File (50 Byte in tutto )
            strOpLinea = "~"
            ' Every header line starts with "~", which privWriteNNConfig skips when loading; the
            ' border is "~" followed by 50 asterisks.
            For intCounter = 1 To 50
                strOpLinea &= "*"
            Next
            stmConfig.WriteLine(strOpLinea)
            strOpStringComment = "~* NaNo config file"
            ' Pads to 50 characters before the closing "*": "~* NaNo config file" is 19 long, so
            ' 31 spaces are added; text already 50 or longer gets no padding.
            For intCounter = 1 To 50 - Len(strOpStringComment)
                strOpStringComment &= " "
            Next
            stmConfig.WriteLine(strOpStringComment & "*")


            strOpStringComment = "~* Date: " & Now
            For intCounter = 1 To 50 - Len(strOpStringComment)
                strOpStringComment &= " "
            Next
            stmConfig.WriteLine(strOpStringComment & "*")

            strOpStringComment = "~* Source: " & strMacchina
            For intCounter = 1 To 50 - Len(strOpStringComment)
                strOpStringComment &= " "
            Next
            stmConfig.WriteLine(strOpStringComment & "*")

            strOpLinea = "~"
            For intCounter = 1 To 50
                strOpLinea &= "*"
            Next
            stmConfig.WriteLine(strOpLinea)


            'Creazione del file vero e proprio
            For intCounter = 0 To UBound(strMemoriaNonCrittata)
                ' The empty fifth part from the split is skipped, leaving exactly one line per
                ' memory block.
                If strMemoriaNonCrittata(intCounter) <> "" Then stmConfig.WriteLine(strMemoriaNonCrittata(intCounter))

            Next

            ' All 30 task slots are written, even empty ones, which come out as for example
            ' "040001,;" and read back as empty strings.
            For intCounter = 0 To 29
                strAllineato = ""
                For i = 1 To Len(Matr_Lun_NR(intCounter))
                    strAllineato = strAllineato & Microsoft.VisualBasic.Right("00" & Hex(Microsoft.VisualBasic.Asc(Microsoft.VisualBasic.Mid(Matr_Lun_NR(intCounter), i, 1))), 2)
                Next
                ' The prefix is "0400" plus the 1-based slot number in two decimal digits, so
                ' index 0 gives "040001," and index 29 gives "040030,"; read back as hex addresses
                ' these lie above &H40000 and outside &H40031 to &H40036, so privWriteNNConfig
                ' treats them as task lines.
                strOpLinea = "0400" & Microsoft.VisualBasic.Right("00" & CStr(intCounter + 1), 2) & "," & strAllineato & ";"
                stmConfig.WriteLine(strOpLinea)
            Next

            stmConfig.Close()


            privReadNNConfig = True

        Catch ex As Exception
            ' Any exception, including file creation errors, releases Busy and closes the writer;
            ' the return value stays False.
            Busy = False
            If stmConfig IsNot Nothing Then
                Try
                    stmConfig.Close()
                Catch
                End Try
            End If
            If boolShowError Then MsgBox(ex.Message)
        End Try
        ' Skips the label below on both the normal and the exception path.
        Exit Function

ErrorMessage:
        ' Reached by GoTo on an empty encryption result or a malformed device reply; the function
        ' returns False.
        Busy = False

        If boolShowError Then MsgBox("Error!", MsgBoxStyle.Critical, "")

        Err.Clear()
    End Function

    ''' <summary>
    ''' Write the configuration to a NN device using an Cwt file
    ''' </summary>
    ''' <param name="strConfigSourceFileNameWithPath">It insert file name of configuration file to use to configure the device (Complete path name)</param>
    ''' <returns></returns>
    Private Function privWriteNNConfig(ByVal strConfigSourceFileNameWithPath As String) As Boolean
        Dim sr As StreamReader = Nothing
        ' Set only after WaitAndTakeBusy, so the error paths clear Busy only when this call took
        ' it, and never while another operation holds it during file parsing.
        Dim boolBusyTaken As Boolean = False
        Try
            ' Any exit other than the final success keeps False.
            privWriteNNConfig = False

            Dim strConfigName As String
            Dim Matr_Lun_Nuova() As String
            Dim memoryAdress() As String
            Dim memoryLenght() As String
            Dim memoryData() As String
            Dim indexMemory As Long
            Dim adress As Long

            Dim strRisposta As String
            Dim strOpString, strOpData As String
            Dim i As Long
            Dim intLimite_Matr As Integer
            Dim strT As String
            Dim strScambio As String
            Dim strMatr As String
            Dim strLeggiRiga As String
            Dim strtempTotal As String

            Dim strConfLed As String
            Dim bytMsgID1 As Integer
            Dim bytMsgID2 As Integer
            Dim bytDayL As Integer
            Dim bytMonthL As Integer
            Dim bytYearL As Integer
            Dim bytHourL As Integer
            Dim bytMinL As Integer
            Dim bytSecL As Integer
            Dim bytWkL As Integer
            Dim bytOpFwL As Integer
            Dim strGotoLinea As String

            Dim frmLetMat_Tasto5 As String
            Dim strMacchina As String
            Dim frmLetMat_Tasto4 As String
            Dim frmLetMat_Tasto As String
            Dim bytLengthEx As Integer

            Dim FileToRead As String
            Dim strNrPrgr As String
            Dim strLunghezzaData As String
            Dim Str_Tasto As String
            Dim StrMemAdd As String
            Dim StrBytes As String
            Dim stFileContent As String
            Dim strData As String
            Dim LenStrTarga As String
            Dim Len_strData As String
            Dim TotNumTasks As String
            Dim strMemoriaCrittataEnc As String

            'Inizializzazione e variabili
            bytMsgID1 = 17
            bytMsgID2 = 13

            strRisposta = ""
            strConfLed = ""
            strLeggiRiga = ""
            strOpString = ""
            StrMemAdd = ""
            StrBytes = ""
            stFileContent = ""
            strLunghezzaData = ""
            Str_Tasto = ""
            strNrPrgr = ""
            strData = ""
            LenStrTarga = ""
            Len_strData = ""
            strMemoriaCrittataEnc = ""
            strConfigName = ""
            strGotoLinea = ""
            adress = 0
            ReDim memoryAdress(0)
            ReDim memoryLenght(0)
            ReDim memoryData(0)
            indexMemory = 0
            intLimite_Matr = 0
            FileToRead = ""
            ReDim Matr_Lun_Nuova(29)
            strtempTotal = ""
            strOpData = ""
            strScambio = ""
            strT = ""
            strMatr = ""
            strMacchina = ""
            frmLetMat_Tasto5 = ""
            bytLengthEx = 0
            frmLetMat_Tasto4 = ""
            frmLetMat_Tasto = ""
            TotNumTasks = ""

            strTipoWTOrigine = ""
            strMemoriaCrittataEnc = ""
            strMemoriaCrittata = ""
            memoryAdress(0) = ""
            memoryLenght(0) = ""
            memoryData(0) = ""

            strConfigName = strConfigSourceFileNameWithPath
            sr = New StreamReader(strConfigName)


            Dim counterMemoria As Long
            ' Starts at -1 so the first task line goes to slot 0; task lines fill Matr_Lun_Nuova
            ' in file order, whatever slot number their address carries.
            counterMemoria = -1

            Do While Not sr.EndOfStream

                strLeggiRiga = sr.ReadLine()
                ' Header lines beginning with "~" are skipped, but a "~* CHECKSUM:" line in any
                ' case rejects the whole file before the device is touched.
                If Mid(strLeggiRiga, 1, 1) = "~" Then
                    If InStr(UCase(strLeggiRiga), "~* CHECKSUM:") > 0 Then
                        If boolShowError Then MsgBox("The selected config file is not good for the device connected!", MsgBoxStyle.Critical, "")
                        sr.Close()
                        Exit Function
                    Else
                        Continue Do
                    End If
                End If


                ' IsNumeric accepts the "&H" prefix, so this tests whether the first six
                ' characters form a hex address; any other line aborts through ErrorMessage.
                If IsNumeric("&H" & Mid(strLeggiRiga, 1, 6)) Then
                    adress = CLng("&H" & Mid(strLeggiRiga, 1, 6))
                    ' Addresses below &H30000 are memory blocks, kept as hex text and written back
                    ' unchanged in file order.
                    If adress < &H30000 Then
                        ReDim Preserve memoryAdress(indexMemory)
                        ReDim Preserve memoryLenght(indexMemory)
                        ReDim Preserve memoryData(indexMemory)
                        memoryAdress(indexMemory) = Mid(strLeggiRiga, 1, 6)
                        ' Skips the six address characters and the comma and drops the trailing
                        ' ";": "00004B,FF;" gives "FF", and the byte count below is 2 hex digits
                        ' divided by 2, which is 1.
                        memoryData(indexMemory) = Mid(strLeggiRiga, 8, Len(strLeggiRiga) - 8)
                        memoryLenght(indexMemory) = Len(memoryData(indexMemory)) \ 2
                        indexMemory += 1

                    ElseIf adress > &H40000 And adress <> &H40031 And adress <> &H40032 And adress <> &H40033 And adress <> &H40034 And adress <> &H40035 And adress <> &H40036 Then 'Da 040000 in poi è MEMORIA DATO (ma per le macchine ad 1 MByte esclusi i CRC del fw sfasa da &H400000) 
                        counterMemoria += 1
                        strOpString = ""

                        ' A line whose data is empty, such as "040001,;", has ";" at position 8
                        ' and stores an empty string.
                        If Mid(strLeggiRiga, 8, 1) <> ";" Then
                            strLeggiRiga = Mid(strLeggiRiga, 8, Len(strLeggiRiga) - 8)

                            For i = 1 To Len(strLeggiRiga) Step 2
                                ' Decodes each pair of hex digits back to one character, reversing
                                ' the encoding done by privReadNNConfig: "41" becomes "A".
                                strOpString = strOpString & Microsoft.VisualBasic.Chr(CInt("&H" & Mid(strLeggiRiga, i, 2)))

                            Next
                        End If
                        ' More than 30 task lines overrun the 30-slot array; the exception goes to
                        ' the Catch and the function returns False.
                        Matr_Lun_Nuova(counterMemoria) = strOpString

                    Else
                        ' Reached for addresses from &H30000 through &H40000 and for &H40031 to
                        ' &H40036.
                        GoTo ErrorMessage
                    End If
                Else
                    GoTo ErrorMessage

                End If

            Loop
            sr.Close()

            ' Busy is taken only after the whole file has parsed, so a bad file never blocks other
            ' operations.
            WaitAndTakeBusy()
            boolBusyTaken = True


            For i = 0 To indexMemory - 1
                ' The address goes as the six hex characters from the file and the length as the
                ' decimal byte count padded to six characters; a reply not starting with "GDHWOK"
                ' stops the sequence, leaving blocks sent before it already written.
                strRisposta = cmdGDW("H", memoryAdress(i), Microsoft.VisualBasic.Right("000000" & memoryLenght(i), 6), memoryData(i), CommType, "", "")
                If Mid(strRisposta, 1, 6) = "GDHWOK" Then

                Else
                    GoTo ErrorMessage

                End If
            Next

            strtempTotal = ""
            ' Builds a run of 18 tabs, used both as padding for each entry and as trailing filler.
            For i = 0 To 17
                strtempTotal = strtempTotal & vbTab

            Next

            strOpData = ""
            For i = 0 To 29
                ' Each of the 30 entries is padded with tabs and cut to exactly 18 characters:
                ' "ABC" becomes "ABC" plus 15 tabs, and a 20-character entry loses its last two
                ' characters.
                strScambio = Microsoft.VisualBasic.Left(Matr_Lun_Nuova(i) & strtempTotal, 18)
                strOpData = strOpData & strScambio
            Next

            ' The trailing 18 tabs make the whole payload 30 x 18 + 18 = 558 characters.
            strOpData = strOpData & strtempTotal

            strRisposta = cmdSCSW(strOpData, CommType, "", "")

            If Mid(strRisposta, 1, 6) = "SCSWOK" Then

            Else
                GoTo ErrorMessage
            End If

            ' Reads one value at address 2B; the three characters after "GD," become bytLengthEx,
            ' which stays 15 if they are not numeric.
            strRisposta = cmdGD("D", "00002B", "000001", CommType, "", "")
            If Mid(strRisposta, 1, 3) = "GD," Then
                bytLengthEx = 15
                Try
                    bytLengthEx = CInt(Mid(strRisposta, 4, 3))
                    Exit Try
                Catch ex As Exception

                    Application.DoEvents()
                End Try
            Else
                GoTo ErrorMessage
            End If

            ' The device clock is set from the PC's local time, with the year as its last two
            ' digits and the weekday numbered from Monday = 1 to Sunday = 7.
            bytDayL = DateAndTime.Day(Now)
            bytMonthL = DateAndTime.Month(Now)
            bytYearL = CInt(Microsoft.VisualBasic.Right(DateAndTime.Year(Now), 2))
            bytHourL = DateAndTime.Hour(Now)
            bytMinL = DateAndTime.Minute(Now)
            bytSecL = DateAndTime.Second(Now)
            bytWkL = DateAndTime.Weekday(Now, FirstDayOfWeek.Monday)
            ' The value read at 2B, or 15, is passed on together with the time.
            bytOpFwL = bytLengthEx

            strRisposta = cmdORGW(bytDayL, bytMonthL, bytYearL, bytHourL, bytMinL, bytSecL, bytWkL, bytOpFwL, CommType, "", "")

            If Mid(strRisposta, 1, 6) = "ORGWOK" Then

            Else
                GoTo ErrorMessage
            End If

            ' Only the success path reaches this release; failures release through the Catch or
            ' ErrorMessage.
            Busy = False

            privWriteNNConfig = True

        Catch ex As Exception
            If boolBusyTaken Then Busy = False
            If sr IsNot Nothing Then sr.Close()
            If boolShowError Then MsgBox(ex.Message)
            Err.Clear()
        End Try
        Exit Function

ErrorMessage:
        ' Error exit for malformed lines or rejected device replies; Busy is released only if this
        ' call took it.
        If boolBusyTaken Then Busy = False
        If sr IsNot Nothing Then sr.Close()

        If boolShowError Then MsgBox("Error!", MsgBoxStyle.Critical, "")
        Err.Clear()
    End Function


    ''' <summary>
    ''' Reads the device configuration into an XML .cwt file through CwtReaderWriter; any failed
    ''' read throws instead of returning a flag. Addresses go in hex and lengths in decimal: for an
    ''' "NN" serial the first block starts at Hex(13) = "00000D" with length 622 - 13 + 1 = 610,
    ''' sent as "000610".
    ''' </summary>
    Public Sub fromEpromToFile(ByVal fileName As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "")
        SetEepromSize()
        'run commands
        Dim str1 As String = cmdGD("H", Hex(Eprom_StartPos_1).PadLeft(6, "0"), (Eprom_EndPos_1 - Eprom_StartPos_1 + 1).ToString.PadLeft(6, "0"), CommType, DeviceDestination, DeviceSource)
        If str1 = "" Then
            Throw New Exception("error reading eeprom")
        End If
        ' Strips the "GD," prefix and the last five characters, leaving only the hex data.
        str1 = CleanResponse(3, str1)

        Dim str2 As String = ""
        Dim str2_add As String = ""
        Dim strSMS As String = ""
        ' Only serials starting with "NG" have a second block plus GPRS/P2P and SMS data; for
        ' others these stay empty strings in the file.
        If privDeviceSN.Substring(0, 2) = "NG" Then
            str2 = cmdGD("H", Hex(Eprom_StartPos_2).PadLeft(6, "0"), (Eprom_EndPos_2 - Eprom_StartPos_2 + 1).ToString.PadLeft(6, "0"), CommType, DeviceDestination, DeviceSource)
            If str2 = "" Then
                Throw New Exception("error reading eeprom")
            End If
            str2 = CleanResponse(3, str2)

            str2_add = GetGPRS_P2PModeParameters()
            ' A failed GPRS/P2P or SMS read does not stop the export; comma-only placeholders are
            ' stored instead, seven empty fields for P2P and four for SMS, so fromFileToEprom can
            ' still split them.
            If Not CheckResponse(str2_add) Then str2_add = ",,,,,,"

            strSMS = GetSMSAlertsText()
            If Not CheckResponse(strSMS) Then strSMS = ",,,"
        End If

        ' Task data is required; an empty or "ERROR" reply throws.
        Dim str3 As String = GetMessages()
        If Not CheckResponse(str3) Then
            Throw New Exception("error reading tasks")
        End If

        'write file
        Dim cwtrw As CwtReaderWriter = New CwtReaderWriter
        ' The device's own serial, firmware and type are stored so Read can later compare them
        ' with the target device.
        cwtrw.Write(fileName, privDeviceSN, privDeviceFw, privDeviceType, str1, str2, str2_add, strSMS, str3)
    End Sub
    ''' <summary>
    ''' Writes an XML .cwt file to the device; CwtReaderWriter.Read throws before anything is sent
    ''' if the file's model prefix, firmware major number or device type differs from the connected
    ''' device.
    ''' </summary>
    Public Sub fromFileToEprom(ByVal fileName As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "")
        SetEepromSize()
        'read file
        Dim str1 As String = ""
        Dim str2 As String = ""
        Dim str2_add As String = ""
        Dim strSMS As String = ""
        Dim str3 As String = ""

        Dim cwtrw As CwtReaderWriter = New CwtReaderWriter
        cwtrw.Read(fileName, privDeviceSN, privDeviceFw, privDeviceType, str1, str2, str2_add, strSMS, str3)

        'check size
        If str1.Length <> 2 * (Eprom_EndPos_1 - Eprom_StartPos_1 + 1) Then
            Throw New Exception("error data size first block")
        End If

        'write 
        If cmdGDW("H", Hex(Eprom_StartPos_1).PadLeft(6, "0"), (Eprom_EndPos_1 - Eprom_StartPos_1 + 1).ToString.PadLeft(6, "0"), str1, CommType, DeviceDestination, DeviceSource) = "" Then
            Throw New Exception("error writing eeprom first block")
        End If

        If privDeviceSN.Substring(0, 2) = "NG" Then
            'check size
            If str2.Length <> 2 * (Eprom_EndPos_2 - Eprom_StartPos_2 + 1) Then
                Throw New Exception("error data size second block")
            End If

            'write eeprom
            If cmdGDW("H", Hex(Eprom_StartPos_2).PadLeft(6, "0"), (Eprom_EndPos_2 - Eprom_StartPos_2 + 1).ToString.PadLeft(6, "0"), str2, CommType, DeviceDestination, DeviceSource) = "" Then
                Throw New Exception("error writing eeprom second block")
            End If

            'GPRS_P2P
            Dim v As String() = str2_add.Split(",")
            Dim k As String = ""
            Dim h As String = ""
            If v.Length >= 7 Then
                k = v(5)
                h = v(6)
            End If
            SetGPRS_P2PModeParameters(v(0), v(1), v(2), v(3), v(4), k, h, False)

            SetSMSAlertsText(strSMS)
        End If
        ' Tasks are stored comma-separated and handed to SetMessages as an array; a False result
        ' throws.
        Dim arr() As String = str3.Split(",")
        If Not SetMessages(arr) Then
            Throw New Exception("error writing tasks.")
        End If
    End Sub


    ''' <summary>
    ''' Sets the EEPROM ranges from the serial prefix: "NN" uses one block from 13 to 622, and any
    ''' other prefix uses 14 to 139 and 342 to 622. The second range is left untouched for "NN";
    ''' only "NG" paths use it.
    ''' </summary>
    Private Sub SetEepromSize()
        If privDeviceSN.Substring(0, 2) = "NN" Then
            Eprom_StartPos_1 = 13
            Eprom_EndPos_1 = 622
        Else
            Eprom_StartPos_1 = 14
            Eprom_EndPos_1 = 139

            Eprom_StartPos_2 = 342
            Eprom_EndPos_2 = 622
        End If
    End Sub


    ''' <summary>
    ''' Drops byteToRemove leading characters and always the last five: with 3, a 15-character reply
    ''' keeps characters 4 to 10. A reply shorter than byteToRemove + 5 makes Substring throw.
    ''' </summary>
    Private Function CleanResponse(ByVal byteToRemove As Integer, ByVal strResponse As String) As String
        Dim strReturnString As String = strResponse
        strReturnString = strReturnString.Substring(byteToRemove)
        strReturnString = strReturnString.Substring(0, strReturnString.Length - 5)
        Return strReturnString
    End Function
    ''' <summary>
    ''' A reply counts as bad when it is empty or equal to "ERROR" in any letter case.
    ''' </summary>
    Private Function CheckResponse(ByVal strResponse As String) As Boolean
        If strResponse = "" Or strResponse.ToUpper = "ERROR" Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' SerialPort subclass that keeps a reference to its BaseStream so it can close and dispose
    ''' that stream itself.
    ''' </summary>
    Private Class DisposableSerialPort
        Inherits SerialPort

        Dim m_SerialStream As Stream

        Private disposedValue As Boolean = False 'Detects Redundant Calls to Disposing the Port

        ''' <summary>
        ''' Shadows the shared method only to expose it under this type; it returns the base result
        ''' unchanged.
        ''' </summary>
        Public Shared Shadows Function GetPortNames() As String()
            Return SerialPort.GetPortNames()
        End Function

        Public Sub New()
            MyBase.new()
        End Sub

        'Since NET2, BaseStream is lazy initialized, so initialize and store it here
        Public Overloads Sub Open()
            ' Declared with Overloads rather than Overrides, so this version and its stream
            ' capture run only when called through a DisposableSerialPort reference.
            MyBase.Open()
            m_SerialStream = Me.BaseStream

            'Remove it from the finalization queue to prevent Finalize() to be called (it throws an exception every time otherwise)
            GC.SuppressFinalize(m_SerialStream)
        End Sub

        ''' <summary>
        ''' Closes the port, disposes the base, then closes, disposes and re-registers the stored
        ''' stream for finalization, each step in its own Try so one failure does not skip the rest.
        ''' Like Open, it hides rather than overrides the base member, so it runs only through this
        ''' type.
        ''' </summary>
        Public Sub Dispose()
            If disposedValue = False Then
                Console.WriteLine("Disposing connection to " + Me.PortName)

                Try
                    Me.Close()
                Catch ex As Exception
                    Application.DoEvents()
                End Try

                Try
                    MyBase.Dispose()
                Catch ex As Exception
                    Application.DoEvents()
                End Try

                Try
                    If m_SerialStream IsNot Nothing Then
                        m_SerialStream.Close()
                    End If
                Catch ex As Exception
                    Application.DoEvents()
                End Try

                Try
                    If m_SerialStream IsNot Nothing Then
                        m_SerialStream.Dispose()
                    End If
                Catch ex As Exception
                    Application.DoEvents()
                End Try

                Try
                    If m_SerialStream IsNot Nothing Then
                        'it was suppressed before, reregister it for finalization
                        GC.ReRegisterForFinalize(m_SerialStream)
                    End If
                Catch ex As Exception
                    Application.DoEvents()
                End Try

                ' Set after all steps, so any later call does nothing.
                disposedValue = True
            End If
        End Sub
    End Class

End Class


''' <summary>
''' Stores a device configuration as one row of a DataTable named "Device_Configuration" saved as
''' XML, with eight string columns, and reads it back through the same schema.
''' </summary>
Public Class CwtReaderWriter
    ''' <summary>
    ''' Write a CWT file with the data passed in input 
    ''' </summary>
    ''' <param name="fileName">File Name where write the data</param>
    ''' <param name="SerialNumber">Serial Number of the device</param>
    ''' <param name="Fw">Firmware of the device</param>
    ''' <param name="DeviceType">Device type of the device</param>
    ''' <param name="GDH_1">String data of the first eeprom block</param>
    ''' <param name="GDH_2">String data of the second eeprom block, only needed for NG device</param>
    ''' <param name="P2P">String data only if a device has gprs</param>
    ''' <param name="SMS">String data only if a device has gprs</param>
    ''' <param name="SCS">String data informations about tasks programmed</param>
    ''' <remarks></remarks>
    Public Sub Write(ByVal fileName As String, ByVal SerialNumber As String, ByVal Fw As String, ByVal DeviceType As String, _
                        ByVal GDH_1 As String, ByVal GDH_2 As String, ByVal P2P As String, ByVal SMS As String, ByVal SCS As String)
        ' defineDt supplies the same eight columns Read expects, so both sides agree on element
        ' names.
        Dim dt As DataTable = defineDt()
        Dim dr As DataRow = dt.NewRow()

        dr("SERIALNUMBER") = SerialNumber
        dr("FIRMWARE") = Fw
        dr("DEVTYPE") = DeviceType

        dr("GDH_1") = GDH_1
        dr("GDH_2") = GDH_2
        dr("P2P") = P2P
        dr("SMS") = SMS

        dr("SCS") = SCS

        dt.Rows.Add(dr)
        ' WriteXml overwrites the file with the single row.
        dt.WriteXml(fileName)

    End Sub
    ''' <summary>
    ''' Read a CWT file and check if the informations stored on that are of the device passed in input
    ''' </summary>
    ''' <param name="fileName">file to read</param>
    ''' <param name="SerialNumber">Serial Number of device</param>
    ''' <param name="Fw">Firmware of device</param>
    ''' <param name="DeviceType">Device type of device</param>
    ''' <param name="GDH_1">String data of the first eeprom block</param>
    ''' <param name="GDH_2">String data of the second eeprom block, only needed for NG device</param>
    ''' <param name="P2P">String data only if a device has gprs</param>
    ''' <param name="SMS">String data only if a device has gprs</param>
    ''' <param name="SCS">String data informations about tasks programmed</param>
    ''' <remarks></remarks>
    Public Sub Read(ByVal fileName As String, ByVal SerialNumber As String, ByVal Fw As String, ByVal DeviceType As String, _
                        ByRef GDH_1 As String, ByRef GDH_2 As String, ByRef P2P As String, ByRef SMS As String, ByRef SCS As String)
        Dim dt As DataTable = defineDt()
        ' ReadXml loads rows into the predefined columns; only row 0 is used, and a file with no
        ' row makes Rows(0) throw.
        dt.ReadXml(fileName)

        ' check serial number type
        If CStr(dt.Rows(0)("SERIALNUMBER")).Substring(0, 2) <> SerialNumber.Substring(0, 2) Then
            Throw New Exception("Different device model !!")
        End If

        ' check firmware version
        Dim fwMajor As String() = CStr(dt.Rows(0)("FIRMWARE")).Split(".")
        Dim fwMajorProj As String() = Fw.Split(".")
        If fwMajor(0) <> fwMajorProj(0) Then
            Throw New Exception("Different firmware !!")
        End If

        ' check device type
        If CStr(dt.Rows(0)("DEVTYPE")) <> DeviceType Then
            Throw New Exception("Different device type !!")
        End If

        ' read configuration data strings
        GDH_1 = dt.Rows(0).Item("GDH_1")
        GDH_2 = dt.Rows(0).Item("GDH_2")

        P2P = dt.Rows(0).Item("P2P")
        SMS = dt.Rows(0).Item("SMS")

        SCS = dt.Rows(0).Item("SCS")

    End Sub

    ''' <summary>
    ''' Columns are added without a type, so each one is String.
    ''' </summary>
    Private Function defineDt() As DataTable
        Dim dt As DataTable = New DataTable("Device_Configuration")
        dt.Columns.Add("SERIALNUMBER")
        dt.Columns.Add("FIRMWARE")
        dt.Columns.Add("DEVTYPE")

        dt.Columns.Add("GDH_1")
        dt.Columns.Add("GDH_2")

        dt.Columns.Add("P2P")
        dt.Columns.Add("SMS")

        dt.Columns.Add("SCS")

        Return dt
    End Function
    ''' <summary>
    ''' Check if the file passed in input is a cwt file
    ''' </summary>
    ''' <param name="filename">file to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsXMLCwtFile(ByVal filename As String) As Boolean
        ' The text is uppercased so the tag checks ignore case; "</DEVICE_CONFIGURATION>" is
        ' present because WriteXml names each row element after the table.
        Dim filecontent As String = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.Default).ToUpper

        If filecontent.Contains("</SERIALNUMBER>") = False Then
            Return False
        End If

        If filecontent.Contains("</DEVICE_CONFIGURATION>") = False Then
            Return False
        End If

        Return True
    End Function
End Class
