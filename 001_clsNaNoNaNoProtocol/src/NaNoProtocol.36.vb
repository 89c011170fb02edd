' Wraps the device's configuration commands in private functions. These cover microphone and
' speaker levels, the whitelist flag and its phone slots, the display date format, UTC or local
' time, acoustic signals, readings restore and dump creation. Most of them follow one pattern.
' They refuse to run while the shared Busy flag is set, set it, and call the matching cmd routine.
' DeviceDestination and DeviceSource are passed only when CommType is "TCPIP". The raw reply is
' then mapped by its leading characters to a Boolean or short text, and Busy is cleared on both
' the normal and the Catch path. The last function works offline: it turns a .DUM dump file of hex
' lines into a decoded .txt file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    '---------------------------------------------------------------
    Private Function privSetMicroAndSpeakerProfile(ByVal intMicroValue As Integer, ByVal intSpeakerValue As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5
        'qmswok--------------------------------------------
        '1234567890123456789012345678901234567890123456789012

        Dim n As Integer = 0
        Dim ris As String = ""
        ' False is what the caller gets when the device is busy, when the call throws, or when the
        ' reply lacks the expected prefix.
        privSetMicroAndSpeakerProfile = False
        Try
            ' Returning here leaves Busy set, so the exchange already in progress keeps ownership
            ' of the flag and still clears it itself.
            If Busy = True Then Exit Function
            Busy = True
            ' Only TCP/IP routing uses destination and source addresses; on other links any values
            ' the caller passed are replaced by blanks.
            If CommType = "TCPIP" Then
                ris = cmdQMSW(n, intMicroValue, intSpeakerValue, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdQMSW(n, intMicroValue, intSpeakerValue, CommType, "", "")
            End If
            ' Success is judged only by the "QMSWOK" prefix; a short or empty reply simply fails
            ' the comparison because Mid returns what characters exist.
            If Mid(ris, 1, 6) = "QMSWOK" Then privSetMicroAndSpeakerProfile = True
            Busy = False
        Catch ex As System.Exception
            ' Clearing Busy in the Catch as well keeps one failed exchange from blocking every
            ' later command.
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Private Function privGetWhiteListUse(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim ris As String = ""
        Dim valore As String = ""
        ' An empty string means busy or exception, while "ERROR" means the device answered with
        ' something other than a UTR reply.
        privGetWhiteListUse = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ris = cmdUTR(CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdUTR(CommType, "", "")
            End If
            If Mid(ris, 1, 3) = "UTR" Then
                ' Mid from position 5 skips "UTR" plus one separator, so "UTR,1" yields "1";
                ' anything other than exactly "1", including a trailing character, reports "OFF".
                valore = Mid$(ris, 5)
                If valore = "1" Then
                    privGetWhiteListUse = "ON"
                Else
                    privGetWhiteListUse = "OFF"
                End If
            Else
                privGetWhiteListUse = "ERROR"
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privSetWhiteListUse(ByVal boolWhiteListEnabled As Boolean, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim ris As String = ""
        Dim valore As String = ""
        privSetWhiteListUse = False
        Try
            If Busy = True Then Exit Function
            Busy = True
            ' The Boolean is encoded as the same "1"/"0" value that privGetWhiteListUse decodes.
            If boolWhiteListEnabled = True Then
                valore = "1"
            Else
                valore = "0"
            End If
            If CommType = "TCPIP" Then
                ris = cmdUTRW(valore, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdUTRW(valore, CommType, "", "")
            End If
            If Mid(ris, 1, 6) = "UTRWOK" Then privSetWhiteListUse = True
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privGetWhiteListItem(ByVal intPhoneItemID As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim ris As String = ""
        Dim valore As String = ""
        privGetWhiteListItem = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ris = cmdITR(intPhoneItemID, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdITR(intPhoneItemID, CommType, "", "")
            End If
            ' The command tag is checked at positions 3 to 5, so two characters are expected
            ' before "ITR" in this reply.
            If Mid(ris, 3, 3) = "ITR" Then
                ' "FF" at positions 29 and 30 marks a free slot; the slot number in the result
                ' comes from reply positions 6 and 7, not from intPhoneItemID, and the number
                ' field is left empty.
                If Mid$(ris, 29, 2) = "FF" Then
                    privGetWhiteListItem = Mid$(ris, 6, 2) & ",,NOT USED"
                Else
                    ' The 20-character number field at positions 9 to 28 loses every "F" and then
                    ' has "A" turned into "+", e.g. "A123" followed by sixteen F's becomes "+123".
                    valore = Replace$(Mid$(ris, 9, 20), "F", "")
                    valore = Replace$(valore, "A", "+")
                    privGetWhiteListItem = Mid$(ris, 6, 2) & "," & valore & ",USED"
                End If
            Else
                privGetWhiteListItem = "ERROR"
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privSetWhiteListItem(ByVal intPhoneItemID As Integer, ByVal strPhoneItem As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5
        'qmswok--------------------------------------------
        '1234567890123456789012345678901234567890123456789012

        Dim SettorePulizia As Integer = 0
        Dim ris As String = ""
        privSetWhiteListItem = False

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ' SettorePulizia is passed as 0 here, whereas privDeleteWhiteListItem passes "FF"
                ' in the same argument.
                ris = cmdITRW(intPhoneItemID, strPhoneItem, SettorePulizia, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdITRW(intPhoneItemID, strPhoneItem, SettorePulizia, CommType, "", "")
            End If
            If Mid(ris, 1, 6) = "ITRWOK" Then privSetWhiteListItem = True
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privDeleteWhiteListItem(ByVal intPhoneItemID As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5
        'qmswok--------------------------------------------
        '1234567890123456789012345678901234567890123456789012
        Dim SettorePulizia As Integer = 0
        Dim ris As String = ""
        privDeleteWhiteListItem = False

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ' Deletion writes the slot as twenty F characters with "FF" in the third argument,
                ' the F padding and FF marker that privGetWhiteListItem treats as an unused slot.
                ris = cmdITRW(intPhoneItemID, "FFFFFFFFFFFFFFFFFFFF", "FF", CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdITRW(intPhoneItemID, "FFFFFFFFFFFFFFFFFFFF", "FF", CommType, "", "")
            End If
            If Mid(ris, 1, 6) = "ITRWOK" Then privDeleteWhiteListItem = True
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privGetDisplayDateTimeFormat(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        '         1         2         3         4         5
        '12345678013456789012345678901234567890123456789012
        'zrf,080311,135
        Dim ris As String = ""
        Dim valore As String = ""
        Dim n As Integer = 0
        Dim giorno As String = ""
        Dim anno As Integer = 0
        Dim mese As Integer = 0
        Dim giornoSett As Integer = 0
        privGetDisplayDateTimeFormat = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ris = cmdUGF(CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdUGF(CommType, "", "")
            End If
            If Mid(ris, 1, 3) = "UGF" Then
                ' The text after "UGF" and one separator is the numeric format index.
                valore = Mid$(ris, 5)
                ' The index is mapped to its name in matrFormato. An index past UBound leaves the
                ' raw number as the result, and a non-numeric tail makes CInt throw, so the result
                ' stays "".
                For n = 0 To UBound(matrFormato)
                    If n = CInt(valore) Then
                        valore = matrFormato(n)
                        Exit For
                    End If
                Next
                privGetDisplayDateTimeFormat = valore
            Else
                privGetDisplayDateTimeFormat = "ERROR"
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privSetDisplayDateTimeFormat(ByVal strDateTimeFormat As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5
        'ccrok--------------------------------------------
        '1234567890123456789012345678901234567890123456789012

        Dim strFormato As Integer
        Dim ris As String = ""
        Dim giorno As String = ""
        Dim anno As Integer = 0
        Dim mese As Integer = 0
        Dim giornoSett As Integer = 0
        privSetDisplayDateTimeFormat = False

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
            Else
                ' Reverse lookup from format name to index; if several entries match, the last one
                ' wins, and if none matches strFormato stays at the Integer default 0.
                For n = 0 To UBound(matrFormato)
                    If matrFormato(n) = strDateTimeFormat Then
                        strFormato = n
                    End If
                Next
                ris = cmdUGFW(strFormato, CommType, "", "")
                If Mid(ris, 1, 6) = "UGFWOK" Then privSetDisplayDateTimeFormat = True
            End If
            ' The lookup is repeated here so the TCP/IP branch, which skipped the block above,
            ' also has an index to send.
            For n = 0 To UBound(matrFormato)
                If matrFormato(n) = strDateTimeFormat Then
                    strFormato = n
                End If
            Next
            If CommType = "TCPIP" Then
                ris = cmdUGFW(strFormato, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdUGFW(strFormato, CommType, "", "")
            End If
            ' The result is only ever set to True, never reset, so on non-TCP links an "UGFWOK"
            ' seen in the first exchange above still counts even if this second reply differs.
            If Mid(ris, 1, 6) = "UGFWOK" Then privSetDisplayDateTimeFormat = True
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privGetUtcOrLocalTime(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        '         1         2         3         4         5         6
        '123456789012345678901234567890123456789012345678901234567890
        'QMT,A,119D0E,100003,55B9, 0, 0, 0, 0, 0, 0,iniettore 6, 00
        '1234567890123456789012345678901234567890123456789012
        'ztp,00

        Dim ris As String = ""
        Dim ztp As String = ""
        Dim valore As String = ""
        Dim n As Integer = 0
        Dim anno As Integer = 0
        Dim mese As Integer = 0
        privGetUtcOrLocalTime = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ris = cmdZTP(CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdZTP(CommType, "", "")
            End If
            If Mid(ris, 1, 4) = "ZTP," Then
                ' Only the code "04" means local time; any other two characters, e.g. "00", report
                ' "U".
                ztp = Mid$(ris, 5, 2)
                If ztp = "04" Then
                    privGetUtcOrLocalTime = "L"
                Else
                    privGetUtcOrLocalTime = "U"
                End If
            Else
                privGetUtcOrLocalTime = "ERROR"
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privSetUtcOrLocalTime(ByVal strUtcOrLocalTime As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5         6
        '123456789012345678901234567890123456789012345678901234567890
        'QMT,A,119D0E,100003,55B9, 0, 0, 0, 0, 0, 0,iniettore 6, 00
        '1234567890123456789012345678901234567890123456789012
        'ztp,00

        Dim ris As String = ""
        Dim ztp As String = ""
        Dim valore As String = ""
        Dim n As Integer = 0
        Dim anno As Integer = 0
        Dim mese As Integer = 0
        Dim ora As String = ""
        Dim min As String = ""
        Dim sec As String = ""
        privSetUtcOrLocalTime = False

        Try
            If Busy = True Then Exit Function
            Busy = True
            If strUtcOrLocalTime = "U" Then
                ' Mirror of the read: "U" sends "00", and any other value, including lowercase
                ' "u", sends "04".
                ztp = "00"
            Else
                ztp = "04"
            End If
            If CommType = "TCPIP" Then
                ris = cmdZTPW(ztp, CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdZTPW(ztp, CommType, "", "")
            End If
            If Mid(ris, 1, 6) = "ZTPWOK" Then privSetUtcOrLocalTime = True

            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privMakeDumpFile(ByVal strDumpFileName As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim valore As String = ""
        privMakeDumpFile = ""

        Try
            ' A busy device returns "". TCP/IP links get "NOT AVAILABLE" without any exchange, and
            ' other links return whatever DumpNN produces.
            If Busy = True Then Exit Function
            If CommType = "TCPIP" Then
                valore = "NOT AVAILABLE"
            Else
                valore = DumpNN(strDumpFileName, CommType, "", "")
            End If
            privMakeDumpFile = valore
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privReadingsRestore(ByVal intReadingsNoToRestore As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        '         1         2         3         4         5         6
        '123456789012345678901234567890123456789012345678901234567890
        'qmtok,1708263,20081121085425,M0N0,0,0,00000000000000000000
        '1234567890123456789012345678901234567890123456789012
        'qmtw--------------------------------------------------------
        'qmtrok--------------------------------------------
        Dim ris As String = ""
        privReadingsRestore = False

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ' The count is left-padded to six digits, e.g. 42 becomes "000042"; Right keeps
                ' only the last six, so 1234567 is sent as "234567".
                ris = cmdRCR(Right("000000" & intReadingsNoToRestore, 6), CommType, DeviceDestination, DeviceSource)
                If Mid(ris, 1, 5) = "RCROK" Then privReadingsRestore = True
            Else
                ris = cmdRCR(Right("000000" & intReadingsNoToRestore, 6), CommType, "", "")
                If Mid(ris, 1, 5) = "RCROK" Then privReadingsRestore = True
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privGetAcousticSignalsProfile(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        '         1         2         3         4         5
        'QMT07  001 4       0678908
        '1234567890123456789012345678901234567890123456789012
        'ext,1,0,0
        Dim ris As String = ""
        Dim valoreExt As String = ""
        privGetAcousticSignalsProfile = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ris = cmdEXT(CommType, DeviceDestination, DeviceSource)
            Else
                ris = cmdEXT(CommType, "", "")
            End If
            If Mid(ris, 1, 4) = "EXT," Then
                ' The ninth reply character is the acoustic flag. In "EXT,1,0,0" it is the final
                ' "0", which maps to "H"; any other character maps to "L".
                valoreExt = Mid$(ris, 9, 1)
                If valoreExt = "0" Then
                    privGetAcousticSignalsProfile = "H"
                Else
                    privGetAcousticSignalsProfile = "L"
                End If
            Else
                privGetAcousticSignalsProfile = "ERROR"
            End If
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    Private Function privSetAcousticSignalsProfile(ByVal strValue As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        '         1         2         3         4         5         6        7   9
        'EXT,0,0 :außergewöhnliche Messung Aus, 0: auffälliger Messwert Aus,0:Meßwert wird gespeichert Aus '678908
        '1234567890123456789012345678901234567890123456789012
        'qmswok--------------------------------------------
        Dim a As String = ""
        Dim valExt1a As String = ""
        Dim valExt2a As String = ""
        Dim valoreExt As String = ""
        privSetAcousticSignalsProfile = False

        Try
            If Busy = True Then Exit Function
            ' Invalid values are rejected before Busy is set, so nothing needs clearing on this
            ' exit.
            If (strValue <> "H") And (strValue <> "L") Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                ' Read-modify-write: the current EXT settings are fetched first so that only the
                ' ninth character is changed when they are written back.
                a = cmdEXT(CommType, DeviceDestination, DeviceSource)
            Else
                a = cmdEXT(CommType, "", "")
            End If
            If Mid(a, 1, 4) = "EXT," Then
                ' Characters 5 to 8 are kept as they are, e.g. "1,0," from "EXT,1,0,0"; the tail
                ' is three characters read from position TAGSIZE.
                valExt1a = Mid(a, 5, 4)
                valExt2a = Mid(a, TAGSIZE, 3)
            Else
                ' Busy must be cleared by hand here because this exit comes after it was set and
                ' bypasses the normal end of the Try.
                Busy = False
                Exit Function
            End If
            If strValue = "L" Then
                ' The setting is rebuilt as prefix, new flag and tail, e.g. prefix "1,0," with "L"
                ' gives "1,0,1" followed by the kept tail.
                valoreExt = valExt1a + "1" + valExt2a
            Else
                valoreExt = valExt1a + "0" + valExt2a
            End If
            If CommType = "TCPIP" Then
                a = cmdEXTW(valoreExt, CommType, DeviceDestination, DeviceSource)
            Else
                a = cmdEXTW(valoreExt, CommType, "", "")
            End If

            If Mid(a, 1, 6) = "EXTWOK" Then privSetAcousticSignalsProfile = True
            Busy = False
        Catch ex As System.Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

    End Function

    '-------------------------------------------
    Private Function privOpenBKPFromDumpFile(ByVal strDumpFileNameWithPath As String, ByVal strDestinationDumpFileNameWithPath As String) As String

        Dim strFileName As String = ""
        Dim contatore As Long
        Dim stringaLetta As String = ""
        Dim righeLette As Long
        Dim contRighe As Long
        Dim strDumpFileNameReading As String
        Dim posizione As Integer
        Dim strFileToWrite As String = ""
        Dim strDestinationFileName As String
        Dim indexInizioLettura As Integer = 17
        Dim indexInizioLetturaTXT As Integer = 13
        Dim matriceDump() As String = Nothing
        Dim matriceDumpTrNN() As String = Nothing

        strDumpFileNameReading = strDumpFileNameWithPath

        ' The extension test is case-insensitive on the last four characters; any other extension
        ' returns Nothing, since no result was assigned.
        If UCase(Mid(strDumpFileNameReading, Len(strDumpFileNameReading) - 3)) <> ".DUM" Then
            Exit Function
        End If

        Dim reader As StreamReader
        Dim writer As StreamWriter

        reader = New StreamReader(strDumpFileNameReading)
        righeLette = -1
        ' -3 means "LEN header not yet seen", and the counter does not move until that line sets
        ' it to -2. The next line makes it -1 and is never stored; storage starts at index 0 on
        ' the second line after the header.
        contRighe = -3

        Do While reader.EndOfStream = False
            ' DoEvents keeps the calling form responsive while long dumps are read.
            Application.DoEvents()
            righeLette = righeLette + 1
            If contRighe >= -2 Then contRighe = contRighe + 1
            stringaLetta = reader.ReadLine
            ' Lines starting with "~" are header lines and are never stored, though they still
            ' advance contRighe. Any index skipped this way stays Nothing and is written out as a
            ' blank line.
            If Mid$(stringaLetta, 1, 1) = "~" Then
                '~* COMMAND :
                '~* IDENTIFICATION :
                '~* FILE VERSION :
                '~* DEVICE TYPE :
                '~* DEVICE CODE :
                '~* OTHER INFO :
                '~* LEN:02132         ;MD5:89E1EA6AA141E48E239EFDA277ED1A27
                '~* QMR,52,N,0,3381,23,076F,1,0,0,0,20100909110918,M0N0,0,71,0,2,M3,0,11,0,1,00,04,04,21,1,1,20100519100804,1,097E,F0A4C1C2,2,01465946,02469946,03411F02,04400F00,05,00,006,01000000,07010101,08540000,09000000,10000000,11;"QED290904110937DU3380NV392807ONKONOK";

                If InStr(UCase(stringaLetta), "~* LEN:") > 0 Then
                    contRighe = -2
                End If
            ElseIf contRighe >= 0 Then


                ' Both arrays grow one slot at a time with Preserve so earlier decoded lines
                ' survive.
                ReDim Preserve matriceDump(contRighe)
                ReDim Preserve matriceDumpTrNN(contRighe)

                If Len(stringaLetta) > 0 Then
                    matriceDump(contRighe) = ""
                    ' Each pair of hex digits becomes one character, e.g. "4142" gives "AB"; an
                    ' odd final digit is converted alone.
                    For contatore = 1 To Len(stringaLetta) Step 2
                        matriceDump(contRighe) = matriceDump(contRighe) & Chr("&H" + Mid(stringaLetta, contatore, 2))
                    Next
                Else
                    ' Empty lines are stored as empty strings and still pass through Decripto, so
                    ' line positions in the output match the input.
                    matriceDumpTrNN(contRighe) = ""
                    matriceDump(contRighe) = ""
                End If

                ' Each character line is decoded with start indices 17 and 13 and the decoded text
                ' replaces that line in the output array.
                matriceDumpTrNN(contRighe) = Decripto("RenleRen", matriceDump(contRighe), "", True, indexInizioLettura, indexInizioLetturaTXT, "", "")

                'cerco la riga con i dati per passarla al decriptatore
                posizione = 0
                ' A ">>> 0x" marker with at most 10 characters from the marker to the end gets a
                ' suffix. The two hex digits after "0x" are added to &H2710 and the sum is sent
                ' through TrString wrapped in "@". For example, "0x1A" gives 10000 + 26, so
                ' "@10026@" goes to TrString.
                posizione = InStr(matriceDumpTrNN(contRighe), ">>> 0x")
                If posizione > 0 Then
                    If Len(matriceDumpTrNN(contRighe)) < posizione + 11 Then
                        matriceDumpTrNN(contRighe) = matriceDumpTrNN(contRighe) & TrString("@" & CStr(&H2710 + CInt("&H" + Mid(matriceDumpTrNN(contRighe), posizione + 6, 2))) & "@")
                    End If
                End If
            End If
        Loop
        reader.Close()

        strDestinationFileName = strDestinationDumpFileNameWithPath
        ' The destination is forced to a .txt name by appending, so "out" becomes "out.txt" and
        ' "out.dat" becomes "out.dat.txt".
        If UCase(Mid(strDestinationFileName, Len(strDestinationFileName) - 3)) <> ".TXT" Then
            strDestinationFileName = strDestinationFileName & ".txt"
        End If
        ' This handler covers only the writing part; exceptions while reading the dump propagate
        ' to the caller instead of returning "ERROR".
        On Error GoTo ErroreScrittura
        ' If no data line followed the header, matriceDumpTrNN is still Nothing, UBound throws in
        ' the loop below, and the handler returns "ERROR".
        writer = File.CreateText(strDestinationFileName)
        'scrivo le righe sul file destinazione
        For contatore = 0 To UBound(matriceDumpTrNN)
            Application.DoEvents()
            ' Lines are written in array order, one per line.
            writer.WriteLine(matriceDumpTrNN(contatore))
        Next
        writer.Close()
        '------------------------------------------------------------------------------------------------
        Return "OK"

ErroreScrittura:
        Return "ERROR"

    End Function

End Class
