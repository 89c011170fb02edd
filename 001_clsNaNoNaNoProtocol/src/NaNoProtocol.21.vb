Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.Sockets

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    Private Function DumpNN(ByVal strDumpFileNameWithPath As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' Errors anywhere up to the Resume Next further down go to ErrorHandler, which returns
        ' "ERROR". Several failed replies also jump there on purpose.
        On Error GoTo ErrorHandler

        DumpNN = ""


        ' A call made while another command is running returns "" at once and touches nothing.
        ' Busy is raised again before each device command below, so it stays set for the whole
        ' dump.
        If Busy Then Exit Function
        Busy = True
        DumpIsON = True

        Dim strFileName As String
        Dim lIndex, lIndex2 As Long
        Dim matrCausaliDump() As String
        Dim k As Integer
        Dim Offst As Integer = 17
        Dim objStreamWriter As StreamWriter
        Dim Prd As Integer = 13
        Dim strLine, strSlct_2, strTmpFrag, strSerial, strTmpTot As String
        Dim strTmp As String = ""

        strSerial = ""
        strLine = ""
        strSlct_2 = ""
        strTmpFrag = ""
        strTmpTot = ""
        strFileName = ""

        Dim strHeader As String = ""
        k = 0
        ReDim matrCausaliDump(0 To 29)

        strTipoWTOrigine = ""
        strTipoWTOrigineCrittato = ""
        strTmpTot = ""

        strMemoriaCrittata = ""

        Busy = True
        ' The reply must start with "MTL", and characters 5-6 must be "NN" or "NG". Everything
        ' from position 5 onward is kept as the serial. For example, "MTL,NN1234" gives "NN1234",
        ' which is used in the header and appended to every backup record.
        strTmp = cmdMTL(CallingFormName, "", "")
        If VB.Mid(strTmp, 1, 3) = "MTL" Then
            If VB.Mid(strTmp, 5, 2) = "NN" Or VB.Mid(strTmp, 5, 2) = "NG" Then
                strSerial = VB.Mid(strTmp, 5)
            Else
                DumpNN = "WRONG DEVICE"
                GoTo Dump_Exit
            End If
        Else
            strSerial = ""
            GoTo ErrorHandler
        End If
        '-----------------------------
        Busy = True
        strTmp = cmdSCS(CallingFormName, "", "")
        ' matrCausaliDump always holds exactly 30 entries. Tab-separated fields after "SCS," fill
        ' slots 0-29, any extra fields are ignored, and missing ones stay "". The file later
        ' writes all 30 slots.
        For lIndex = 0 To 29
            matrCausaliDump(lIndex) = ""
        Next
        If VB.Mid(strTmp, 1, 4) = "SCS," Then
            matrCausali = Split((VB.Mid(strTmp, 5)), Chr(9), , CompareMethod.Binary)
            For lIndex = 0 To UBound(matrCausali, 1)
                If lIndex < 30 Then
                    matrCausaliDump(lIndex) = matrCausali(lIndex)
                End If
            Next
        Else
            GoTo ErrorHandler
        End If
        '-----------------------------

        Busy = True
        strTmp = cmdGD("H", "000000", "000140", CallingFormName, "", "")
        If VB.Mid(strTmp, 1, 3) = "GD," Then
            ' Each block reply drops the "GD," prefix and its last 5 characters. It is stored as
            ' "address,data;@", where "@" marks the block boundary for the Split below.
            strTmpTot = "000000," + (VB.Mid(strTmp, 4, Len(strTmp) - 8)) + ";@"
        Else
            GoTo ErrorHandler
        End If
        For lIndex = 1 To 392
            System.Windows.Forms.Application.DoEvents()
            If StopDump Then

                StopDump = False
                DumpNN = "STOPPED"
                GoTo Dump_Exit

            End If
            Busy = True
            ' Block start addresses step by 500 from 324 and are written as six hex digits. lIndex
            ' 1 gives 324, "000144"; lIndex 2 gives 824, "000338". The last pass, 392, starts at
            ' 195824, and the final read at 02FEE4 (196324) follows it.
            strTmp = cmdGD("H", VB.Right("000000" + Hex(CStr(324 + (lIndex - 1) * 500)), 6), "000500", CallingFormName, "", "")
            If VB.Mid(strTmp, 1, 3) = "GD," Then
                strTmpTot = strTmpTot + VB.Right("000000" + Hex(CStr(324 + (lIndex - 1) * 500)), 6) + "," + VB.Mid(strTmp, 4, Len(strTmp) - 8) + ";@"
            Else
                GoTo ErrorHandler
            End If
        Next lIndex
        Busy = True
        strTmp = cmdGD("H", "02FEE4", "000283", CallingFormName, "", "")
        If VB.Mid(strTmp, 1, 3) = "GD," Then
            strTmpTot = strTmpTot + "02FEE4," + VB.Mid(strTmp, 4, Len(strTmp) - 8) + ";@"
        Else
            GoTo ErrorHandler
        End If
        ' One leading block, 392 looped blocks and one trailing block make 394 "@"-terminated
        ' pieces. Split then yields 395 elements whose last is empty, so UBound must be 394 or the
        ' read is treated as incomplete.
        k = 394
        ReDim strMemoriaNonCrittata(0)
        strMemoriaNonCrittata = Split(strTmpTot, "@", , CompareMethod.Binary)
        If UBound(strMemoriaNonCrittata, 1) <> k Then
            GoTo ErrorHandler
        End If

        '-----------------------------
        Busy = True
        ' On "BKPDWNOK", the loop reads the backup records from matrStr. An empty single-element
        ' matrStr skips straight to Backup_Exit.
        strTmp = cmdBKP(False, CallingFormName, "", "")

        ReDim matrBackup(0)
        ReDim matrBackupHex(0)
        matrBackup(0) = ""
        matrBackupHex(0) = ""
        If VB.Mid(strTmp, 1, 8) = "BKPDWNOK" Then

            Dim dLastKeepAlive As Date = Now
            If UBound(matrStr) = 0 And matrStr(0) = "" Then GoTo Backup_Exit
            lIndex2 = 0

            For lIndex = LBound(matrStr) To UBound(matrStr)

                System.Windows.Forms.Application.DoEvents()

                'timeout 15 seconds
                If (lIndex Mod 10 = 0) Then
                    ' Every tenth record, if more than 15 seconds have passed since the last
                    ' keep-alive, Busy is dropped around privKeepConnection so the link is
                    ' refreshed during a long loop.
                    If (DateDiff(DateInterval.Second, dLastKeepAlive, Now) > 15) Then
                        Busy = False
                        privKeepConnection()
                        Busy = True
                        dLastKeepAlive = Now
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If

                ' The serial is appended to the record itself, so matrStr is changed in place.
                matrStr(lIndex) = matrStr(lIndex) + strSerial

                Dim strDay, strMonth, strYear, strHH, strNN, strSS As String
                Dim dTmpDate As Date
                Dim strCrypted As String
                strDay = "" : strMonth = "" : strYear = "" : strHH = "" : strNN = "" : strSS = ""
                ' Characters 3-10 are read as hex seconds since 1970. Multiplying by 10,000,000
                ' and adding the 1601-to-1970 offset in 100 ns units gives the FILETIME value that
                ' FromFileTimeUtc expects.
                dTmpDate = Date.FromFileTimeUtc((&H989680 * CLng("&H" + VB.Mid(matrStr(lIndex), 3, 8))) + 116444736000000000)
                strLine = formattadataora(dTmpDate)

                ' The positions assume formattadataora returns "yyyy-mm-dd hh:nn:ss". The line is
                ' rebuilt as "dd/mm/yy hh.nn.ss" followed by two spaces.
                strDay = VB.Mid(strLine, 9, 2)
                strMonth = VB.Mid(strLine, 6, 2)
                strYear = VB.Mid(strLine, 3, 2)

                strHH = VB.Mid(strLine, 12, 2)
                strNN = VB.Mid(strLine, 15, 2)
                strSS = VB.Mid(strLine, 18, 2)

                strLine = strDay + "/" + strMonth + "/" + strYear + " " + _
                                strHH + "." + strNN + "." + strSS + _
                                "  "


                ' matrBackup and matrBackupHex grow together, one slot per record, and lIndex2
                ' counts only records that reached this point.
                ReDim Preserve matrBackup(lIndex2), matrBackupHex(lIndex2)
                ' From here until Backup_Exit, errors are skipped instead of going to
                ' ErrorHandler. This includes errors in later iterations of this loop.
                On Error Resume Next
                ' Each record becomes a five-digit running number, the time, and the first two hex
                ' characters. The code is also passed to TrString as "@" + (10000 + code) + "@";
                ' for example, "1A" (26) gives "@10026@".
                matrBackup(lIndex2) = VB.Right("00000" + CStr(lIndex2 + 1), 5) + ": " + strLine + " >>> 0x" + _
                    VB.Mid(matrStr(lIndex), 1, 2) + " - " + _
                    TrString("@" + CStr(10000 + CInt("&H" + VB.Mid(matrStr(lIndex), 1, 2))) + "@")

                'CRYPTO HERE
                strCrypted = Cripto("RenleRen", matrBackup(lIndex2), "", True, Offst, Prd, "", "")

                ' With DefParameters True, Cripto uses Offst 17 and Prd 13 and skips the device
                ' read, so its first argument plays no part. Each encoded character is then
                ' written as two hex digits.
                If Len(strCrypted) > 0 Then
                    matrBackupHex(lIndex2) = ""
                    For intChar As Integer = 1 To Len(strCrypted)
                        matrBackupHex(lIndex2) = matrBackupHex(lIndex2) + VB.Right("00" + Hex(Asc(VB.Mid(strCrypted, intChar, 1))), 2)
                    Next intChar
                Else
                    strCrypted = ""
                    matrBackupHex(lIndex2) = ""
                End If
                'END CRYPTO
                lIndex2 += 1
            Next lIndex
        Else
            GoTo ErrorHandler
        End If


Backup_Exit:
        ' Backup_Exit is reached both from the empty-backup case and at the end of the loop, and
        ' restores normal error trapping before the file is written.
        On Error GoTo ErrorHandler

        Busy = False
        DumpIsON = False
        ' A stop request raised during the backup loop is honoured here, before any file is
        ' created.
        If StopDump Then
            StopDump = False
            DumpNN = "STOPPED"
            GoTo Dump_Exit
        End If
        '-----------------------------


        strFileName = strDumpFileNameWithPath
        ' The last four characters are compared case-insensitively, so ".dum" is appended only
        ' when no such extension is present.
        If (VB.Mid(UCase(strFileName), Len(strFileName) - 3)) <> ".DUM" Then strFileName = strFileName + ".dum"
        objStreamWriter = System.IO.File.CreateText(strFileName)

        '-----------------------------
        strLine = "~"
        For lIndex = 1 To 50
            strLine = strLine + "*"
        Next lIndex
        ' The frame line is "~" plus 50 asterisks. Each header line is padded with spaces to 50
        ' characters and closed with "*", so every frame line is 51 characters wide.
        objStreamWriter.WriteLine(strLine)
        '-----------------------------

        strHeader = "~* NaNo dump file"
        For lIndex = 1 To 50 - Len(strHeader)
            strHeader = strHeader + " "
        Next lIndex
        objStreamWriter.WriteLine(strHeader + "*")

        '-----------------------------

        strHeader = "~* Date: " + CStr(VB.Now)
        For lIndex = 1 To 50 - Len(strHeader)
            strHeader = strHeader + " "
        Next lIndex
        objStreamWriter.WriteLine(strHeader + "*")

        '-----------------------------
        strHeader = "~* Source: " + strSerial
        For lIndex = 1 To 50 - Len(strHeader)
            strHeader = strHeader + " "
        Next lIndex
        objStreamWriter.WriteLine(strHeader + "*")

        '-----------------------------
        strLine = "~"
        For lIndex = 1 To 50
            strLine = strLine + "*"
        Next lIndex
        objStreamWriter.WriteLine(strLine)

        '-----------------------------

        For lIndex = 0 To UBound(strMemoriaNonCrittata, 1)
            ' The empty element left after the final "@" is skipped. Each memory block is written
            ' as "address,data;" on its own line.
            If strMemoriaNonCrittata(lIndex) <> "" Then objStreamWriter.WriteLine(strMemoriaNonCrittata(lIndex))
        Next lIndex

        '-----------------------------
        strTmpFrag = ""
        For lIndex = 0 To 29

            strSlct_2 = ""
            For lIndex2 = 1 To Len(matrCausaliDump(lIndex))
                strSlct_2 = strSlct_2 + VB.Right("00" + Hex(Asc(VB.Mid(matrCausaliDump(lIndex), lIndex2, 1))), 2)
            Next lIndex2

            ' Each of the 30 text slots is written as "0400", a two-digit index from 01 to 30, a
            ' comma, the slot text in hex (two digits per character) and ";". An empty slot gives
            ' "04000N,;".
            strLine = "0400" + VB.Right("00" + CStr(lIndex + 1), 2) + "," + strSlct_2 + ";"
            objStreamWriter.WriteLine(strLine)
            strTmpFrag = strTmpFrag + strLine

        Next lIndex
        strLine = "~"
        For lIndex = 1 To 50
            strLine = strLine + "*"
        Next lIndex
        objStreamWriter.WriteLine(strLine)

        ' The MD5 hash and the length cover strTmpTot and strTmpFrag. That is, the memory blocks
        ' still include their "@" separators, and the 30 slot lines are joined without line
        ' breaks, so the hash does not match the file text byte for byte.
        strHeader = "~* 2nd Checksum: " + getMD5Hash(strTmpTot + strTmpFrag)

        For lIndex = 1 To 50 - Len(strHeader)
            strHeader = strHeader + " "
        Next lIndex
        objStreamWriter.WriteLine(strHeader + "*")

        strHeader = "~* Len: " + CStr(Len(strTmpTot + strTmpFrag))
        For lIndex = 1 To 50 - Len(strHeader)
            strHeader = strHeader + " "
        Next lIndex
        objStreamWriter.WriteLine(strHeader + "*")

        strLine = "~"
        For lIndex = 1 To 50
            strLine = strLine + "*"
        Next lIndex
        objStreamWriter.WriteLine(strLine)

        ' Encoded backup lines come last, and any record whose encoding came out empty is left
        ' out.
        For lIndex = 0 To UBound(matrBackupHex, 1)
            If matrBackupHex(lIndex) <> "" Then objStreamWriter.WriteLine(matrBackupHex(lIndex))
        Next lIndex

        objStreamWriter.Close()
        DumpNN = "OK"

Dump_Exit:
        ' Dump_Exit is the exit for both "OK" and early returns such as "WRONG DEVICE" and
        ' "STOPPED", and clears both flags.
        Busy = False
        DumpIsON = False
        Exit Function

ErrorHandler:
        Busy = False
        DumpIsON = False
        DumpNN = "ERROR"
        Err.Clear()
        ' If the output file was already created when the failure happened, control resumes at
        ' Close_Writer so the partial file is closed.
        If objStreamWriter IsNot Nothing Then Resume Close_Writer
        Exit Function

Close_Writer:
        On Error Resume Next
        objStreamWriter.Close()
        Exit Function

    End Function


    ''' <summary>
    ''' Builds the binary digits by repeated division by 2, then left-pads to a multiple of four.
    ''' For example, 5 becomes "101" and then "0101", and 0 becomes "0000".
    ''' </summary>
    Private Function Int2Bin(ByVal Num As Long) As String
        Dim r As Long
        Dim bin As String
        Dim i As Integer, Cmd As String
        Int2Bin = ""
        bin = ""
        Cmd = ""

        r = Num
        Do Until r <= 1
            Cmd = CStr(r Mod 2) + Cmd
            r = r \ 2
        Loop
        Cmd = CStr(r) + Cmd
        ' The padding adds 4 minus (length Mod 4) zeros. A six-digit result, for example, gets
        ' two.
        If (Len(Cmd) Mod 4) <> 0 Then
            For i = 1 To (4 - Len(Cmd) Mod 4)
                Cmd = "0" + Cmd
            Next i
        End If
        bin = Cmd

        Int2Bin = bin

    End Function

    ''' <summary>
    ''' Reads the string from its rightmost character, weighting each digit by 2 to the power of its
    ''' distance from the right. "0101" gives 1 + 4 = 5, the inverse of Int2Bin.
    ''' </summary>
    Private Function Bin2Lng(ByVal strNum As String) As Long
        Dim i As Integer
        Dim swp As Integer
        Dim bit As String
        Dim sum As Long
        Bin2Lng = 0
        sum = 0
        swp = 0
        For i = Len(strNum) To 1 Step -1
            bit = VB.Mid(strNum, i, 1)
            sum = sum + CLng(CLng(bit) * 2 ^ swp)
            swp = swp + 1
        Next i
        Bin2Lng = sum

    End Function

    ''' <summary>
    ''' Sends the L request and returns "L," followed by the eight characters after the first colon
    ''' of the reply. It returns "" when the read fails, the prefix is wrong or no line break
    ''' follows the colon.
    ''' </summary>
    Private Function cmdL(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'I duecentopuntiL CR
        'invia

        On Error GoTo ErrorHandler

        Dim iColonPos As Integer
        Dim iLineEnd As Integer

        If CallingFormName = "TCPIP" Then

            'C*SNG6D48320d514359774490113520244,T:020215008+000340200<T*!
            'C*SNG6D48320d514359774490113520244,L:020215008+000340200<L*!
            TxMessage = ""
            cmdL = ""
            ' Over TCP/IP the request is wrapped in a "C*SNG" frame addressed to DeviceDestination
            ' and ended by "*!". A separate ricevi thread listens for the "*!" CR LF terminator
            ' while this loop pumps events every 200 ms until RxON is cleared.
            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<L*!"
            RxON = True
            WriteSerial(CallingFormName)
            '-------------------------
            Dim thrX As New System.Threading.Thread(AddressOf ricevi)
            thrX.Start("*!" + Chr(13) + Chr(10))
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            '-------------------------
            If Not ReadSerial(False, CallingFormName, 0, "*!" + Chr(13) + Chr(10)) Then
                Exit Function
            Else
                Dim strRX0 As String
                Dim iTcpColonPos As Integer
                Dim iTcpLineEnd As Integer
                strRX0 = RxMessage
                ' The reply must carry the same destination followed by "L:". The value starts
                ' after the first colon in the whole message.
                If InStr(strRX0, "C*SNG" + DeviceDestination + "L:", CompareMethod.Binary) > 0 Then
                    iTcpColonPos = InStr(strRX0, ":", CompareMethod.Binary)
                    iTcpLineEnd = InStr(iTcpColonPos + 1, strRX0, vbNewLine, CompareMethod.Binary)
                    If iTcpLineEnd > 0 Then
                        Dim rxL As String
                        rxL = VB.Mid(strRX0, iTcpColonPos + 1, 8)
                        cmdL = "L," + rxL
                    Else
                        cmdL = ""
                    End If
                Else
                    cmdL = ""
                End If
            End If
            ' RxMessage is cleared on both paths so a later command does not read this reply.
            RxMessage = ""
            Exit Function
        End If


        TxMessage = ""
        cmdL = ""
        ' On the direct link the request is CharUsedForComm plus "<L", and the reply must start
        ' with "L:".
        TxMessage = CharUsedForComm + "<L"
        WriteSerial(CallingFormName)
        '-------------------------
        If Not ReadSerial(False, CallingFormName, 0, "*!" + Chr(13) + Chr(10)) Then
            Exit Function
        Else
            Dim strRX0 As String
            strRX0 = RxMessage
            If VB.Mid(strRX0, 1, 2) = "L:" Then
                iColonPos = InStr(strRX0, ":", CompareMethod.Binary)
                iLineEnd = InStr(iColonPos + 1, strRX0, vbNewLine, CompareMethod.Binary)
                If iLineEnd > 0 Then
                    Dim rxL As String
                    rxL = VB.Mid(strRX0, iColonPos + 1, 8)
                    cmdL = "L," + rxL
                Else
                    cmdL = ""
                End If
            Else
                cmdL = ""
            End If
        End If
        RxMessage = ""
        Exit Function

ErrorHandler:

    End Function

    ''' <summary>
    ''' Substitutes each character using its own table for each character-code range. The table
    ''' index moves with the character's position by Offset plus (position-1)*Periodic, so repeated
    ''' characters encode differently. If the parameter read fails, the input is returned unchanged.
    ''' </summary>
    Private Function Cripto(ByVal Device As String, ByVal strToCrypt As String, Optional ByVal CallingFormName As String = "", Optional ByVal DefParameters As Boolean = False, Optional ByVal Offst As Integer = 0, Optional ByVal Prd As Integer = 200, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim Cntr As Integer
        Dim strTmpVAR_ As String
        Dim strGD As String

        strGD = ""
        Cripto = strToCrypt

        Dim Offset, Periodic As String

        Offset = ""
        Periodic = ""

        ' With DefParameters True, the caller's Offst and Prd are used. Otherwise, three units are
        ' read from the address in the last six characters of cnstMatr_2 over the link named by
        ' CallingFormName. "IN" reads nothing, so it always ends in the unchanged return.
        If DefParameters Then
            Offset = CStr(Offst)
            Periodic = CStr(Prd)
        Else
            Busy = True
            Dim strOffset As String
            strOffset = VB.Right(cnstMatr_2, 6)

            If CallingFormName = "" Or CallingFormName = "LOCAL" Then
                strGD = cmdGD("H", strOffset, "000003", "", "", "")
            ElseIf CallingFormName = "OUT" Then
                strGD = cmdGDRemote("H", strOffset, "000003", False, "OUT")
            ElseIf CallingFormName = "IN" Then
                System.Windows.Forms.Application.DoEvents()
            ElseIf CallingFormName = "TCPIP" Then
                strGD = cmdGD("H", strOffset, "000003", "TCPIP", DeviceDestination, DeviceSource)
            End If

            If VB.Mid(strGD, 1, 3) = "GD," Then
                ' Reply characters 6-7 and 8-9 are taken as hex. For example, if they were "11"
                ' and "0D", Offset would be 17 and Periodic 13.
                Offset = CInt("&H" + (VB.Mid(strGD, 6, 2)))
                Periodic = CInt("&H" + (VB.Mid(strGD, 8, 2)))
            Else
                Busy = False
                GoTo ErrorHandler
            End If
            Busy = False
        End If

        strTmpVAR_ = ""
        For Cntr = 1 To Len(strToCrypt)

            Dim CdcTmp As Integer

            ' For 'A' (65) at position 1 with offset 17 and period 13, CdcTmp is 82, and (82-65)
            ' Mod 26 selects matr4 entry 17. At position 2, CdcTmp is 95, which selects entry 4.
            CdcTmp = CInt(Offset) + ((Cntr - 1) * CInt(Periodic)) + Asc(VB.Mid(strToCrypt, Cntr, 1)) 'posit+contat

            ' Codes 0, 13, 36 and 64 pass through unchanged. The other ranges are 1-12, 14-32,
            ' 33-35, 37-63, 65-90, 91-96 and 97-122, and every code from 123 up falls to the last
            ' branch, whose 133 entries cover codes 123 to 255.
            If Asc(VB.Mid(strToCrypt, Cntr, 1)) = 36 Or Asc(VB.Mid(strToCrypt, Cntr, 1)) = 64 Or Asc(VB.Mid(strToCrypt, Cntr, 1)) = 0 Or Asc(VB.Mid(strToCrypt, Cntr, 1)) = 13 Then
                'NEITHER CODE (DO NOT CHANGE)
                strTmpVAR_ = strTmpVAR_ + VB.Mid(strToCrypt, Cntr, 1)
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) < 13 Then
                '12 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr0((CdcTmp - 1) Mod 12))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) > 13 And Asc(VB.Mid(strToCrypt, Cntr, 1)) < 33 Then
                '19 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr1((CdcTmp - 14) Mod 19))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) = 33 Or Asc(VB.Mid(strToCrypt, Cntr, 1)) = 34 Or Asc(VB.Mid(strToCrypt, Cntr, 1)) = 35 Then
                '3 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr2((CdcTmp - 33) Mod 3))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) > 36 And Asc(VB.Mid(strToCrypt, Cntr, 1)) < 64 Then
                '27 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr3((CdcTmp - 37) Mod 27))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) > 64 And Asc(VB.Mid(strToCrypt, Cntr, 1)) < 91 Then
                '26 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr4((CdcTmp - 65) Mod 26))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) > 90 And Asc(VB.Mid(strToCrypt, Cntr, 1)) < 97 Then
                '6 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr5((CdcTmp - 91) Mod 6))
            ElseIf Asc(VB.Mid(strToCrypt, Cntr, 1)) > 96 And Asc(VB.Mid(strToCrypt, Cntr, 1)) < 123 Then
                '26 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr6((CdcTmp - 97) Mod 26))
            Else
                '133 PRE REPEATED CODE
                strTmpVAR_ = strTmpVAR_ + Chr(matr7((CdcTmp - 123) Mod 133))
            End If
        Next Cntr
        ' Without a failed read, the result is the same length as the input, one character per
        ' input character.
        Cripto = strTmpVAR_

ErrorHandler:

    End Function

End Class
