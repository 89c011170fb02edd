' Sends clock (ORG), reading (LTR) and IDM commands to a measuring device and turns each reply
' into a short result string. There are three transport paths: local serial through
' WriteSerial/ReadSerial; "TCPIP", where the command is wrapped as "C*SNG" + destination + command
' + "*!" and a background ricevi thread collects the reply while the caller polls RxON; and the
' remote modem path through WriteModemGSM/ReadModemGSM with TxMessageOUT/RxMessageOUT. Each
' function writes its command into the shared transmit buffer before sending and clears the
' receive buffer after parsing it. LTR downloads leave their readings in the shared matrStr array.
' An empty string means a reply arrived but did not match, while an early Exit Function returns
' Nothing.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    ''' <summary>
    ''' Reads the device clock. On TCPIP the reply is parsed between the first colon and the "*!"
    ''' terminator; on serial it is parsed between "ORG:" and the CRLF. Both paths re-slice
    ''' fixed-width fields into an "ORG,a,b,c,..." string.
    ''' </summary>
    Private Function cmdORG(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' Any runtime error, such as a failed transport call, jumps to the handler, and the
        ' function then returns Nothing.
        On Error GoTo ERR_cmdORG
        Dim mystr As String
        Dim newMessage As String

        ' nel caso di TCPIP la cosa e' piu' complicata
        ' perche' la comunicazione coinvolge piu' Nanometers in rete

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            mystr = ""

            ' The destination id is placed between "C*SNG" and the command so that only the
            ' addressed unit on the network acts on it, and "*!" marks the end of the frame.
            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<ORG*!"

            ' PRIMA di Inviare il comando devo impostare
            ' RxON a TRUE cosi' Ricevi() si mette in ascolto
            RxON = True
            WriteSerial(CallingFormName)

            ' ricevi is started with "*!" + CRLF as its argument, which is the same terminator
            ' that closes the TCPIP frames.
            Dim myThread As New Thread(AddressOf ricevi)
            myThread.Start("*!" + vbCrLf)

            ' ed aspetto che si ponga FALSO prima di continuare
            While RxON
                ' DoEvents keeps the form responsive during the wait. The 200 ms sleep sets how
                ' often RxON is checked, so the loop never ends unless something else clears RxON.
                Application.DoEvents()
                Thread.Sleep(200)
            End While

            ' If the read fails, nothing is assigned to the result, so the caller receives Nothing
            ' rather than "".
            If Not ReadSerial(False, CallingFormName) = True Then
                Exit Function
            End If

            Dim rmsg As String = RxMessage

            ' The match includes DeviceDestination, so a reply tagged with another unit's id
            ' counts as not received.
            If InStr(rmsg, "C*SNG" + DeviceDestination + "ORG:") > 0 Then

                ' The first colon anywhere in the buffer is taken as the one after "ORG", so the
                ' parse assumes there is no earlier colon.
                Dim iniPos As Integer = InStr(rmsg, ":")
                Dim endPos As Integer = InStr(iniPos + 1, rmsg, "*!")

                If endPos > 0 Then
                    ' The length endPos - iniPos - 2 copies from just after the colon up to two
                    ' characters before "*!". With iniPos=14 and endPos=50, s holds positions
                    ' 15..48, and character 49 is dropped.
                    Dim s As String = Mid$(rmsg, iniPos + 1, endPos - iniPos - 1 - 1)

                    ' The fixed offsets 1, 4, 7, 12, 15 and 18 take two characters each, offset 26
                    ' takes one and offset 32 takes two. A reply that is too short yields empty
                    ' fields, because Mid past the end returns "".
                    newMessage = "ORG," + Mid(s, 1, 2) + "," + Mid(s, 4, 2) + "," + Mid(s, 7, 2) + _
                    "," + Mid(s, 12, 2) + "," + Mid(s, 15, 2) + "," + Mid(s, 18, 2) + "," + Mid(s, 26, 1) + "," + Mid(s, 32, 2)
                Else
                    newMessage = ""
                End If
            Else
                ' segnalo che non e' arrivato
                newMessage = ""
            End If
            RxMessage = ""
            cmdORG = newMessage
        Else
            TxMessage = ""
            mystr = ""

            ' On the direct serial path the command has no network wrapper and no terminator.
            TxMessage = CharUsedForComm + "<ORG"

            WriteSerial(CallingFormName)

            ' A failed read skips the whole parse and leaves the result as Nothing.
            If ReadSerial(False, CallingFormName) = True Then

                ' analizza la risposta
                Dim rmsg As String = RxMessage

                ' The reply must begin exactly with "ORG:". Any leading character counts as not
                ' received.
                If Mid(rmsg, 1, 4) = "ORG:" Then

                    Dim iniPos As Integer = InStr(rmsg, ":")
                    Dim endPos As Integer = InStr(iniPos + 1, rmsg, vbCrLf)

                    If endPos > 0 Then
                        ' The length endPos - iniPos - 4 drops the three characters before the
                        ' CRLF. Here iniPos is 4, so with endPos=45 s covers positions 5..41,
                        ' which is 37 characters.
                        Dim s As String = Mid$(rmsg, iniPos + 1, endPos - iniPos - 4)

                        newMessage = "ORG," + Mid(s, 1, 2) + "," + Mid(s, 4, 2) + "," + Mid(s, 7, 2) + "," + Mid(s, 12, 2) + "," + _
                        Mid(s, 15, 2) + "," + Mid(s, 18, 2) + "," + Mid(s, 26, 1) + "," + Mid(s, 32, 2)
                    Else
                        newMessage = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    newMessage = ""
                End If
                RxMessage = ""
                cmdORG = newMessage
            End If
        End If
        Exit Function

ERR_cmdORG:
        Exit Function

    End Function
    ''' <summary>
    ''' Reads the clock over the modem and returns "ORG," followed by the raw text after a fixed
    ''' offset. When FromScheduling is set, the command is resent on every pass of the loop, up to
    ''' six attempts, and each attempt uses the longer read timeout.
    ''' </summary>
    Private Function cmdORGRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ERR_cmdORGRemote
        Dim mystr As String
        Dim newMessage As String

        Dim iAttesaRisposta As Long

        Dim timeout As Integer
        If FromScheduling Then
            ' This value is passed as the first argument to ReadModemGSM, so a call made during
            ' scheduling gets twice the value used otherwise.
            timeout = 6
        Else
            timeout = 3
        End If

        ' The same counter tracks both failed reads and replies that do not contain the echoed
        ' command, so six problems of either kind end the retries.
        iAttesaRisposta = 0
        ' attende la risposta alla GPRS DIAL
        Do
            TxMessageOUT = ""
            mystr = ""
            TxMessageOUT = CharUsedForComm + "<ORG"

            WriteModemGSM(TxMessageOUT + vbCrLf, CallingFormName)

            If Not ReadModemGSM(timeout, , CallingFormName) = True Then
                ' se ha chiamato durante uno scheduling ritenta altrimenti rinuncia
                If FromScheduling Then
                    iAttesaRisposta += 1
                    If iAttesaRisposta >= 6 Then
                        ' When six scheduled attempts in a row fail to read, the function returns
                        ' Nothing without parsing.
                        Exit Function
                    End If
                    ' The stale buffer is cleared before the command is resent, so the next read
                    ' does not match old text.
                    RxMessageOUT = ""
                    ' tenta dinuovo
                    Continue Do
                Else
                    ' A call made outside scheduling gives up after one failed read and returns
                    ' Nothing.
                    Exit Function
                End If
            Else
                If FromScheduling = True Then
                    ' $NaNoOK:{0001,2008-04-07 12:22:41,DWN,30}
                    If InStr(1, RxMessageOUT, CharUsedForComm + "<ORG") > 0 Then
                        ' The buffer is trimmed to start at the echoed command, which drops any
                        ' status lines received before it, such as the one in the comment above.
                        ' The prefix check below relies on this trim.
                        RxMessageOUT = Mid$(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm + "<ORG"))
                        ' $NaNoOK:{ORG:3B,00,07,08,11,16,58,0
                        Exit Do
                    Else
                        iAttesaRisposta += 1
                        If iAttesaRisposta >= 6 Then
                            ' termina la ricerca se non trova nulla
                            Exit Do
                        End If
                    End If
                Else
                    Exit Do
                End If
            End If
        Loop

        ' analizza la risposta
        Dim rmsg As String = RxMessageOUT

        ' The five-character comparison matches CharUsedForComm + "<ORG" only when CharUsedForComm
        ' is a single character.
        If Mid(rmsg, 1, 5) = CharUsedForComm + "<ORG" Then

            ' The data is taken from fixed position 12 onward, without searching for a separator.
            Dim iniPos As Integer = 11
            Dim endPos As Integer = InStr(iniPos + 1, rmsg, vbCrLf)

            If endPos > 0 Then
                ' The length endPos - iniPos - 1 copies positions 12 up to the character before
                ' the CRLF. For endPos=40 that gives 28 characters.
                Dim s As String = Mid$(rmsg, iniPos + 1, (endPos - iniPos - 1))

                ' Unlike the serial path, the text is passed through without being cut into
                ' fields.
                newMessage = "ORG," + s
            Else
                newMessage = ""
            End If
        Else
            ' segnalo che non e' arrivato
            newMessage = ""
        End If

        RxMessageOUT = ""
        cmdORGRemote = newMessage
        Exit Function

ERR_cmdORGRemote:
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the device clock over serial. It returns "ORGWOK" when the reply contains
    ''' "ORG:&gt;*!" + CRLF, "ORGWKO" otherwise, and Nothing when the read fails.
    ''' </summary>
    Private Function cmdORGWOLD(ByVal DD As Integer, ByVal MM As Integer, ByVal YY As Integer, ByVal HH As Integer, ByVal NN As Integer, ByVal SS As Integer, ByVal WW As Integer, ByVal FF As Integer, Optional ByVal CallingFormName As String = "") As String
        TxMessage = ""
        Dim mystr As String = ""
        ' Each number is padded and cut to its last two digits with Right("00" & x, 2). For
        ' example, DD=7 becomes "07" and YY=2024 becomes "24". WW is appended unpadded, so a value
        ' of 10 or more adds extra characters.
        TxMessage = CharUsedForComm & ">ORG" & Right("00" & DD, 2) & Right("00" & MM, 2) & Right("00" & YY, 2) & Right("00" & HH, 2) & Right("00" & NN, 2) & Right("00" & SS, 2) & WW & Right("00" & FF, 2)

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName) = True Then

            Dim rmsg As String = RxMessage
            Dim s As String
            If CBool(InStr(rmsg, "ORG:>*!" + vbCrLf)) Then
                s = "ORGWOK"
            Else
                s = "ORGWKO"
            End If
            RxMessage = ""
            cmdORGWOLD = s
        Else
            Exit Function
        End If


    End Function

    ''' <summary>
    ''' Writes the device clock. On TCPIP the confirmation must carry DeviceDestination; on serial
    ''' the plain "ORG:&gt;*!" + CRLF acknowledgement is enough.
    ''' </summary>
    Private Function cmdORGW(ByVal DD As Integer, ByVal MM As Integer, ByVal YY As Integer, ByVal HH As Integer, ByVal NN As Integer, ByVal SS As Integer, ByVal WW As Integer, ByVal FF As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' nel caso di TCPIP la cosa e' piu' complicata
        ' perche' la comunicazione coinvolge piu' Nanometers in rete
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Dim mystr As String = ""
            ' The payload has the same layout as the serial form, with the network prefix added
            ' before it and "*!" after it.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">ORG" & Right("00" & DD, 2) & Right("00" & MM, 2) & Right("00" & YY, 2) & Right("00" & HH, 2) & Right("00" & NN, 2) & Right("00" & SS, 2) & WW & Right("00" & FF, 2) & "*!"

            ' PRIMA di Inviare il comando devo impostare
            ' RxON a TRUE cosi' Ricevi() si mette in ascolto
            RxON = True

            WriteSerial(CallingFormName)

            ' ed avvio la ricezione della conferma di avvio della macchina
            ' lo faccio qui per evitare che si metta in ascolto saxpettando la risposta
            ' di SNG prima che SNG stesso abbia dato peer scontata l'accensione del dispositivo
            Dim myThread As New Thread(AddressOf ricevi)

            myThread.Start("*!" + vbCrLf)

            ' ed aspetto che si ponga FALSO prima di continuare
            While RxON
                Application.DoEvents()
                Thread.Sleep(200)
            End While

            ' On TCPIP, ReadSerial is still called after the ricevi wait, and a failure there
            ' returns Nothing.
            If Not ReadSerial(False, CallingFormName) = True Then
                Exit Function
            End If

            Dim rmsg As String = RxMessage

            Dim s As String
            ' InStr returns 0 when there is no match, and CBool turns 0 into False and any
            ' position into True.
            If CBool(InStr(rmsg, "C*SNG" + DeviceDestination + "ORG:>*!")) Then
                s = "ORGWOK"
            Else
                s = "ORGWKO"

            End If
            RxMessage = ""
            cmdORGW = s
        Else
            TxMessage = ""
            Dim mystr As String = ""
            TxMessage = CharUsedForComm & ">ORG" & Right("00" & DD, 2) & Right("00" & MM, 2) & Right("00" & YY, 2) & Right("00" & HH, 2) & Right("00" & NN, 2) & Right("00" & SS, 2) & WW & Right("00" & FF, 2)

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName) = True Then

                Dim rmsg As String = RxMessage
                Dim s As String
                If CBool(InStr(rmsg, "ORG:>*!" + vbCrLf)) Then
                    s = "ORGWOK"
                Else
                    s = "ORGWKO"

                End If
                RxMessage = ""
                cmdORGW = s
            Else
                Exit Function
            End If

        End If


    End Function
    ''' <summary>
    ''' Writes the device clock over the modem and returns "ORGW" only when the reply contains
    ''' "ORG:Updated". A mismatch returns "" and a failed read returns Nothing.
    ''' </summary>
    Private Function cmdORGWRemote(ByVal DD As Integer, ByVal MM As Integer, ByVal YY As Integer, ByVal HH As Integer, ByVal NN As Integer, ByVal SS As Integer, ByVal WW As Integer, ByVal FF As Integer, Optional ByVal CallingFormName As String = "") As String
        ' aspetta la risposta di GPRS DIAL
        ' risponde in questo modo
        ' $NaNoOK:{0001,2008-04-07 12:22:41,DWN,30}

        TxMessageOUT = ""
        Dim mystr As String = ""
        ' The payload is the same as in cmdORGW; only the transport differs, and CRLF is added
        ' when the command is written.
        TxMessageOUT = CharUsedForComm & ">ORG" & Right("00" & DD, 2) & Right("00" & MM, 2) & Right("00" & YY, 2) & Right("00" & HH, 2) & Right("00" & NN, 2) & Right("00" & SS, 2) & WW & Right("00" & FF, 2)

        WriteModemGSM(TxMessageOUT + vbCrLf, CallingFormName)

        If ReadModemGSM(3, , CallingFormName) = True Then

            ' analizza la risposta
            ' NaNoOK:{ORG:3B,00,07,08,11,16,58,02}
            Dim rmsg As String = RxMessageOUT

            ' The reply must start with the echoed set command, which assumes CharUsedForComm is
            ' one character.
            If Mid(rmsg, 1, 5) = CharUsedForComm + ">ORG" Then
                Dim iniPos As Integer = InStr(1, rmsg, vbCrLf)
                ' At least two CRLFs must be present: the first ends the echo and the second must
                ' come at least two characters after it.
                Dim endPos As Integer = InStr(iniPos + 2, rmsg, vbCrLf)

                If endPos > 0 Then
                    Dim s As String = Mid$(rmsg, iniPos + 2)

                    ' The success text is searched for in the whole buffer, not only after the
                    ' echo.
                    If InStr(rmsg, "ORG:Updated") > 0 Then
                        cmdORGWRemote = "ORGW"

                    Else
                        cmdORGWRemote = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    cmdORGWRemote = ""
                End If
            Else
                ' segnalo che non e' arrivato
                cmdORGWRemote = ""
            End If
            RxMessageOUT = ""
        Else
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Asks the device over serial to delete its stored readings. It returns "LTRERASED" when a
    ''' reply starting with "LTR:" contains "DELETED" in any letter case.
    ''' </summary>
    Private Function cmdLTRDelOLD(Optional ByVal CallingFormName As String = "") As String
        TxMessage = ""
        Dim mystr As String = ""

        TxMessage = CharUsedForComm + "=LTR"

        WriteSerial(CallingFormName)


        ' The text "Reading deleted" is passed to ReadSerial as its fourth argument.
        If ReadSerial(False, CallingFormName, , "Reading deleted") = True Then
            ' analizza la risposta
            Dim rmsg As String = RxMessage

            If Mid(rmsg, 1, 4) = "LTR:" Then

                Dim iniPos As Integer = InStr(rmsg, ":")
                ' The search starts two characters after the colon, so a CRLF directly after the
                ' colon does not count.
                Dim endPos As Integer = InStr(iniPos + 2, rmsg, vbCrLf)

                If endPos > 0 Then
                    Dim s As String = Mid$(rmsg, iniPos + 2)
                    ' UCase makes the match case-insensitive, and the whole buffer is searched.
                    If InStr(UCase(rmsg), "DELETED") > 0 Then
                        cmdLTRDelOLD = "LTRERASED"
                    Else
                        cmdLTRDelOLD = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    cmdLTRDelOLD = ""
                End If
            Else
                ' segnalo che non e' arrivato
                cmdLTRDelOLD = ""
            End If
            RxMessage = ""
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Deletes the stored readings either through the TCPIP wrapper, where the reply must carry
    ''' DeviceDestination, or directly over serial. Both paths give the same "LTRERASED" result.
    ''' </summary>
    Private Function cmdLTRDel(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' nel caso di TCPIP la cosa e' piu' complicata
        ' perche' la comunicazione coinvolge piu' Nanometers in rete
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Dim mystr As String = ""

            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "=LTR*!"

            ' PRIMA di Inviare il comando devo impostare
            ' RxON a TRUE cosi' Ricevi() si mette in ascolto
            RxON = True
            WriteSerial(CallingFormName)

            Dim myThread As New Thread(AddressOf ricevi)
            myThread.Start("*!" + vbCrLf)

            ' ed aspetto che si ponga FALSO prima di continuare
            While RxON
                Application.DoEvents()
                Thread.Sleep(200)
            End While

            If Not ReadSerial(False, CallingFormName, , "Reading deleted") = True Then
                Exit Function
            End If

            Dim rmsg As String = RxMessage

            ' On TCPIP the reply may have text before the tagged "LTR:", because this uses InStr
            ' rather than a prefix check.
            If InStr(rmsg, "C*SNG" + DeviceDestination + "LTR:") > 0 Then

                ' As in cmdORG, the first colon in the buffer is taken as the one after "LTR".
                Dim iniPos As Integer = InStr(rmsg, ":")
                Dim endPos As Integer = InStr(iniPos + 2, rmsg, vbCrLf)

                If endPos > 0 Then
                    Dim s As String = Mid$(rmsg, iniPos + 2)
                    If InStr(UCase(rmsg), "DELETED") > 0 Then
                        cmdLTRDel = "LTRERASED"
                    Else
                        cmdLTRDel = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    cmdLTRDel = ""
                End If
            Else
                ' segnalo che non e' arrivato
                cmdLTRDel = ""
            End If
            RxMessage = ""
        Else
            TxMessage = ""
            Dim mystr As String = ""

            TxMessage = CharUsedForComm + "=LTR"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, , "Reading deleted") = True Then
                ' analizza la risposta
                Dim rmsg As String = RxMessage

                If Mid(rmsg, 1, 4) = "LTR:" Then

                    Dim iniPos As Integer = InStr(rmsg, ":")
                    Dim endPos As Integer = InStr(iniPos + 2, rmsg, vbCrLf)

                    If endPos > 0 Then
                        Dim s As String = Mid$(rmsg, iniPos + 2)
                        If InStr(UCase(rmsg), "DELETED") > 0 Then
                            cmdLTRDel = "LTRERASED"
                        Else
                            cmdLTRDel = ""
                        End If
                    Else
                        ' segnalo che non e' arrivato
                        cmdLTRDel = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    cmdLTRDel = ""
                End If
                RxMessage = ""
            Else

                Exit Function

            End If
        End If

    End Function

    ''' <summary>
    ''' Deletes the readings over the modem. Here success needs the exact text "Reading deleted" in
    ''' its original letter case, not the upper-cased "DELETED" test used on serial.
    ''' </summary>
    Private Function cmdLTRDelRemote(Optional ByVal CallingFormName As String = "") As String
        TxMessageOUT = ""
        Dim mystr As String = ""

        TxMessageOUT = CharUsedForComm + "=LTR"

        WriteModemGSM(TxMessageOUT + vbCrLf, CallingFormName)

        ' The same text is passed as ReadModemGSM's fifth argument, and the read timeout argument
        ' is 3.
        If ReadModemGSM(3, , CallingFormName, , "Reading deleted") = True Then

            ' analizza la risposta
            Dim rmsg As String = RxMessageOUT

            If Mid(rmsg, 1, 5) = CharUsedForComm + "=LTR" Then

                ' If the echo has no CRLF, iniPos is 0 and the next search starts at position 2.
                Dim iniPos As Integer = InStr(1, rmsg, vbCrLf)
                Dim endPos As Integer = InStr(iniPos + 2, rmsg, vbCrLf)

                If endPos > 0 Then
                    Dim s As String = Mid$(rmsg, iniPos + 2)

                    If InStr(rmsg, "Reading deleted") > 0 Then
                        cmdLTRDelRemote = "LTRERASED"
                    Else
                        cmdLTRDelRemote = ""
                    End If
                Else
                    ' segnalo che non e' arrivato
                    cmdLTRDelRemote = ""
                End If
            Else
                ' segnalo che non e' arrivato
                cmdLTRDelRemote = ""
            End If
            RxMessageOUT = ""
        Else
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Downloads the stored readings over serial into matrStr and returns "LTRDWNOK" on a reply
    ''' that starts with "LTR:".
    ''' </summary>
    Private Function cmdLTROLD(Optional ByVal NoMoreWait As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        ' matrStr is reset to one empty element first, so a failed or unmatched read leaves no
        ' readings from an earlier download.
        ReDim matrStr(0)
        matrStr(0) = ""

        TxMessage = ""
        Dim mystr As String = ""

        TxMessage = CharUsedForComm + "<LTR"

        WriteSerial(CallingFormName)

        ' NoMoreWait only chooses the value passed as ReadSerial's first argument. Either way, a
        ' failed read returns Nothing.
        If NoMoreWait = True Then
            If ReadSerial(False, CallingFormName) = True Then
                GoTo A_POSTO
            End If
            Exit Function
        ElseIf ReadSerial(True, CallingFormName) = True Then
            GoTo A_POSTO
        Else
            Exit Function
        End If

A_POSTO:
        ' analizza la risposta
        Dim rmsg As String = RxMessage
        Dim newMessage As String = " Letture: " + vbCrLf

        If Mid(rmsg, 1, 4) = "LTR:" Then

            Dim iniPos As Integer = InStr(rmsg, ":")
            ' The text from two characters after the colon is split on CRLF + ">", so each reading
            ' line becomes one element.
            matrStr = Split(Mid(rmsg, iniPos + 2), vbCrLf + ">", -1, CompareMethod.Binary)
            ' The last seven characters of the final element are cut off. An element of 20
            ' characters keeps its first 13. If the element is shorter than seven characters, Mid
            ' gets a negative length and throws; there is no handler here, so the exception
            ' reaches the caller.
            matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)
            newMessage = "LTRDWNOK"
        Else
            ' segnalo che non e' arrivato
            newMessage = ""
        End If
        RxMessage = ""
        cmdLTROLD = newMessage
    End Function

    ''' <summary>
    ''' Downloads the stored readings into matrStr over TCPIP or serial and returns "LTRDWNOK" when
    ''' the reply matches. The two branches use separate labels because both belong to the same
    ''' function.
    ''' </summary>
    Private Function cmdLTR(Optional ByVal NoMoreWait As Boolean = False, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", _
	Optional ByVal DeviceSource As String = "") As String
        ' nel caso di TCPIP la cosa e' piu' complicata
        ' perche' la comunicazione coinvolge piu' Nanometers in rete
        If CallingFormName = "TCPIP" Then
            ReDim matrStr(0)
            matrStr(0) = ""
            TxMessage = ""
            Dim mystr As String = ""

            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<LTR*!"

            ' PRIMA di Inviare il comando devo impostare
            ' RxON a TRUE cosi' Ricevi() si mette in ascolto
            RxON = True
            WriteSerial(CallingFormName)

            Dim myThread As New Thread(AddressOf ricevi)
            myThread.Start("*!" + vbCrLf)

            ' ed aspetto che si ponga FALSO prima di continuare
            While RxON
                Application.DoEvents()
                Thread.Sleep(200)
            End While

            If NoMoreWait = True Then
                If ReadSerial(False, CallingFormName) = True Then
                    GoTo A_POSTO
                End If
                Exit Function
            ElseIf ReadSerial(True, CallingFormName) = True Then
                GoTo A_POSTO

            Else
                Exit Function
            End If

' This label is reached only after a successful read on the TCPIP branch.
A_POSTO:
            Dim rmsg As String = RxMessage

            ' analizza la risposta
            Dim newMessage As String = " Letture: " + vbCrLf

            ' The reply must contain "LTR:" tagged with DeviceDestination. The split and the
            ' seven-character trim below work the same way as on serial.
            If InStr(rmsg, "C*SNG" + DeviceDestination + "LTR:") > 0 Then

                Dim iniPos As Integer = InStr(rmsg, ":")
                matrStr = Split(Mid(rmsg, iniPos + 2), vbCrLf + ">", -1, CompareMethod.Binary)
                matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)
                newMessage = "LTRDWNOK"
            Else
                ' segnalo che non e' arrivato
                newMessage = ""
            End If
            RxMessage = ""

            cmdLTR = newMessage
            ' The TCPIP branch returns here, so the serial code below runs only for other callers.
            Return cmdLTR
        End If

        ReDim matrStr(0)
        matrStr(0) = ""
        ' On this path RxMessage is also cleared before sending, so leftover text cannot be
        ' mistaken for the reply.
        RxMessage = ""
        TxMessage = ""
        Dim mystr1 As String = ""

        TxMessage = CharUsedForComm + "<LTR"

        WriteSerial(CallingFormName)

        If NoMoreWait = True Then
            If ReadSerial(False, CallingFormName) = True Then
                GoTo A_POSTO1
            End If
            Exit Function
        ElseIf ReadSerial(True, CallingFormName) = True Then
            GoTo A_POSTO1
        Else
            Exit Function
        End If

A_POSTO1:
        ' analizza la risposta
        Dim rmsg1 As String = RxMessage
        Dim newMessage1 As String = " Letture: " + vbCrLf

        If Mid(rmsg1, 1, 4) = "LTR:" Then

            Dim iniPos As Integer = InStr(rmsg1, ":")
            matrStr = Split(Mid(rmsg1, iniPos + 2), vbCrLf + ">", -1, CompareMethod.Binary)
            matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)
            newMessage1 = "LTRDWNOK"
        Else
            ' segnalo che non e' arrivato
            newMessage1 = ""
        End If
        RxMessage = ""
        cmdLTR = newMessage1

    End Function
    ''' <summary>
    ''' Downloads the readings over the modem, with a read timeout argument of 5 and True as the
    ''' second argument. matrStr is filled with comma-separated values rather than lines.
    ''' </summary>
    Private Function cmdLTRRemote(Optional ByVal CallingFormName As String = "") As String
        ReDim matrStr(0)
        matrStr(0) = ""

        TxMessageOUT = ""
        Dim mystr As String = ""

        TxMessageOUT = CharUsedForComm + "<LTR"

        WriteModemGSM(TxMessageOUT + vbCrLf, CallingFormName)

        If ReadModemGSM(5, True, CallingFormName) = True Then

            ' analizza la risposta
            Dim rmsg As String = RxMessageOUT
            Dim newMessage As String = " Letture: " + vbCrLf

            If Mid(rmsg, 1, 5) = CharUsedForComm + "<LTR" Then

                Dim iniPos As Integer = InStr(1, rmsg, vbCrLf)
                ' The split starts just after the first CRLF. Example: "<LTR" & vbCrLf & "1,2"
                ' gives {"1", "2"}.
                matrStr = Split(Mid(rmsg, iniPos + 2), ",")
                ' Unlike the serial download, no trailing characters are cut from the last
                ' element, so any text after the final value stays in it.
                newMessage = "LTRDWNOK"
            Else
                ' segnalo che non e' arrivato
                newMessage = ""
            End If
            RxMessageOUT = ""
            cmdLTRRemote = newMessage
        Else
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Sends the IDM command with a language number, for example NumLanguage=2 gives
    ''' CharUsedForComm + "&gt;IDM2". It returns "IDMWOK" only when the reply begins with exactly
    ''' "IDM:&gt;*!" + CRLF, which is 9 characters; any other reply returns "IDMWKO".
    ''' </summary>
    Private Function cmdIDMWOLD(ByVal NumLanguage As Integer, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ERR_cmdIDMWOLD
        TxMessage = ""
        Dim mystr As String = ""


        TxMessage = CharUsedForComm + ">IDM" + CStr(NumLanguage)

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName) = True Then
            ' analizza la risposta
            Dim rmsg As String = RxMessage
            Dim newMessage As String

            If Mid(rmsg, 1, 9) = "IDM:>*!" + vbCrLf Then
                newMessage = "IDMWOK"
            Else
                ' segnalo che non e' arrivato
                newMessage = "IDMWKO"
            End If
            RxMessage = ""
            cmdIDMWOLD = newMessage
        Else
            Exit Function
        End If

        Exit Function
' Runtime errors end the call here and return Nothing, the same result as a failed read.
ERR_cmdIDMWOLD:
        Exit Function

    End Function
End Class
