' Sends text commands to an instrument and turns its replies into comma-separated results such as
' "NLT,123" over three paths: WriteSerial/ReadSerial with TxMessage and RxMessage,
' WriteModemGSM/ReadModemGSM with TxMessageOUT and RxMessageOUT, and a TCPIP path that wraps the
' command in a "C*SNG" frame addressed to DeviceDestination. The shared RxON flag links senders
' and receive loops. riceviSempre appends incoming bytes to RxMessage only while RxON is set, and
' riceviConfiguratore2 and riceviConfiguratoreOLD clear RxON once a reply is complete or times
' out. Command methods clear their reply buffer after parsing. They return an empty string when
' the read fails, the reply prefix is wrong or a runtime error jumps to GestErr.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Net.Sockets
Imports System.Text

Partial Public Class NaNoProtocol



    ''' <summary>
    ''' Waits, polling every 100 ms, until RxMessage contains any one of several match texts, or
    ''' until it has stopped growing for too long. It does not read the network itself, so another
    ''' loop must be filling RxMessage while RxON is True. On a match it leaves the reply in
    ''' RxMessage and only clears RxON; on timeout or error it also empties RxMessage.
    ''' </summary>
    Private Sub riceviConfiguratore2(ByVal strCmpr As Object)
        'Quando viene ricevuto uno solo dei caratteri della stringa arrtesta la ktura
        Dim Rx As Integer = 0
        Dim countLen As Long
        Dim sb As New StringBuilder
        countLen = 0
        Dim nacount As Integer = 0
        Dim maxLen As Long = 0

        ' strCmpr holds entries separated by ";", and each entry is a one-character type followed
        ' by the match text. For example, "1ABC;0XYZ" gives types "1" and "0" and match texts
        ' "ABC" and "XYZ".
        Dim parametri() As String = Split(CStr(strCmpr), ";")
        Dim tipoParametro(UBound(parametri)) As String
        Dim stringaCmp(UBound(parametri)) As String

        Dim i As Integer

        Dim Count As Integer


        For i = 0 To UBound(parametri)
            tipoParametro(i) = Mid$(parametri(i), 1, 1)
            ' An entry of one character, or an empty entry from a trailing ";", gives an empty
            ' match text, and InStr reports an empty search string as found, so such an entry ends
            ' the wait at once.
            stringaCmp(i) = Mid$(parametri(i), 2)
        Next

        ' The loop also stops if some other code clears RxON, and in that case RxMessage is left
        ' untouched.
        While RxON
            Try
                'Termine se ricevo almeno uno dei parametri passati
                Try
                    For Count = 0 To UBound(parametri)
                        If tipoParametro(Count) = "1" Then
                            If InStr(1, RxMessage, stringaCmp(Count).ToString) > 0 Then
                                ' Clearing RxON is the signal that callers polling the flag wait
                                ' for; the matched reply stays in RxMessage for them to parse.
                                RxON = False
                                Exit Sub
                            End If
                        Else
                            If InStr(RxMessage, stringaCmp(Count).ToString) > 0 Then
                                RxON = False
                                Exit Sub
                            End If
                        End If

                    Next
                Catch ex As Exception
                    RxMessage = ""
                    RxON = False
                    Exit While
                End Try
                ' nacount counts 100 ms ticks since RxMessage last grew. For example, if
                ' privTCPIPNetworkRxTimeOut * TAGSIZE is 50, the wait gives up after 51 idle
                ' sleeps, about 5.1 seconds plus DoEvents time.
                If nacount > privTCPIPNetworkRxTimeOut * TAGSIZE Then
                    RxON = False
                    RxMessage = ""
                    Exit Sub
                End If
                nacount += 1

                System.Windows.Forms.Application.DoEvents()
                ' Growth is measured against the longest length seen so far, so any new data
                ' restarts the idle count. A buffer that another thread shortens does not restart
                ' it.
                countLen = Len(RxMessage)
                If maxLen < countLen Then
                    maxLen = countLen
                    nacount = 0
                End If
                Thread.Sleep(100)
            Catch ex As Exception
                System.Windows.Forms.Application.DoEvents()
                RxON = False
                RxMessage = ""
                Exit Sub
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads the network stream itself and appends decoded text to RxMessage until the reply is
    ''' complete. A reply is complete when it contains strCmpr and is as long as the length field at
    ''' its head says. The loop stops when the peer closes the stream, after too many idle seconds,
    ''' or on any error.
    ''' </summary>
    Private Sub riceviConfiguratoreOLD(ByVal strCmpr As Object)
        Dim Rx As Integer = 0
        Dim sb As New StringBuilder
        Dim nacount As Integer = 0
        While RxON
            ' The array has 8130 elements, and each Read asks for at most 8129 bytes.
            Dim myreadBuffer(8129) As Byte

            Dim data As String = ""
            Try
                ' A ReadTimeout of -1 means an infinite timeout. Read is only called after
                ' DataAvailable reports bytes, so it does not wait here.
                TCPIPNetStr.ReadTimeout = -1
                If TCPIPNetStr.DataAvailable Then
                    nacount = 0
                    Rx = TCPIPNetStr.Read(myreadBuffer, 0, 8129)
                    ' Bytes are decoded with the system default code page before being appended.
                    data = System.Text.Encoding.Default.GetString(myreadBuffer, 0, Rx)
                    ' A Read that returns zero bytes means the remote side closed the connection.
                    If Rx = 0 Then
                        RxON = False
                        Exit While
                    End If

                    RxMessage = RxMessage & data


                    If InStr(RxMessage, strCmpr.ToString) > 0 Then
                        If RxMessage.Length > 6 Then

                            Try
                                ' Characters 2 to 6 are read as a count of 8-character units after
                                ' a 6-character head. For example, "X00003" at the start gives num
                                ' 24, so the reply is complete once it holds at least 30
                                ' characters. A non-numeric field throws, and the Catch empties
                                ' the buffer.
                                Dim num As Integer = CInt(RxMessage.Substring(1, 5)) * 8
                                If RxMessage.Length >= (num + 6) Then
                                    RxON = False
                                End If

                            Catch ex As Exception
                                RxMessage = ""
                                RxON = False
                            End Try

                        End If

                    End If
                ElseIf nacount > privTCPIPNetworkRxTimeOut Then
                    RxON = False


                End If
                Thread.Sleep(1000)
                nacount += 1

                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                System.Windows.Forms.Application.DoEvents()
                RxON = False
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads the stream without end, with no timeout. While RxON is set it appends each decoded
    ''' chunk to RxMessage; while RxON is clear it drops the bytes it has read. It returns only when
    ''' the peer closes the stream or a read throws, and it never changes RxON.
    ''' </summary>
    Private Sub riceviSempre()
        Dim Rx As Integer = 0
        Dim sb As New StringBuilder

        While True
            Dim myreadBuffer(8129) As Byte

            Try

                TCPIPNetStr.ReadTimeout = -1
                ' With an infinite timeout, this Read blocks the calling thread until data arrives
                ' or the connection closes.
                Rx = TCPIPNetStr.Read(myreadBuffer, 0, 8129)
                If Rx = 0 Then
                    Exit While
                End If
                If RxON Then
                    RxMessage = RxMessage & System.Text.Encoding.Default.GetString(myreadBuffer, 0, Rx)
                Else
                    System.Windows.Forms.Application.DoEvents()
                End If

            Catch ex As Exception
                System.Windows.Forms.Application.DoEvents()
                Exit Sub
            End Try
        End While

    End Sub

    ''' <summary>
    ''' Invia e riceve il comando MTL attraverso una comunicazione con GSM
    ''' </summary>
    Private Function cmdMTLRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        ' Any runtime error jumps to GestErr and returns the value assigned so far, which is the
        ' empty string set at the top of each pass.
        On Error GoTo GestErr

        Dim STR As String, CmdPos As Integer, Pos1 As Integer, MTLText As String
        Dim TimeOut As Integer
        ' Scheduled calls wait with timeout value 6, and interactive calls with 3, in whatever
        ' unit ReadModemGSM uses.
        If FromScheduling Then TimeOut = 6 Else TimeOut = 3
        Dim ScheduleCount As Long = 0
        Do
            TxMessageOUT = ""
            cmdMTLRemote = ""
            TxMessageOUT = CharUsedForComm & "<MTL"

            WriteModemGSM(TxMessageOUT & ControlChars.CrLf, CallingFormName)
            ' For scheduled calls, a read failure is retried. The sixth consecutive failure
            ' returns an empty string. An interactive call gives up on the first failure.
            If Not ReadModemGSM(TimeOut, False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then
                If FromScheduling Then
                    ScheduleCount += 1
                    If ScheduleCount >= 6 Then
                        Exit Function
                    End If
                    RxMessageOUT = ""
                    Continue Do
                Else
                    Exit Function
                End If
            Else
                If FromScheduling Then
                    ' In scheduled mode the echoed command is looked for, and the text is kept
                    ' from its start.
                    If InStr(1, RxMessageOUT, CharUsedForComm & "<MTL") > 0 Then
                        ' The reply is cut so that it starts at the echoed command, which the
                        ' prefix test below requires.
                        RxMessageOUT = Mid$(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<MTL"))
                        Exit Do
                    Else
                        ScheduleCount += 1
                        ' After six replies without the echo, the loop stops. The prefix test then
                        ' fails, because the echo is absent, so the result is empty.
                        If ScheduleCount >= 6 Then
                            Exit Do
                        End If
                    End If
                Else
                    Exit Do
                End If
            End If

        Loop While True

        STR = RxMessageOUT
        ' The test compares exactly five characters, so it can only match when CharUsedForComm is
        ' a single character.
        If Mid$(STR, 1, 5) = CharUsedForComm & "<MTL" Then
            ' The text starts at character 12 and ends before the first CRLF after it. For
            ' example, with a CRLF at position 20, MTLText is characters 12 to 19.
            CmdPos = 11
            Pos1 = InStr(CmdPos + 1, STR, ControlChars.CrLf)
            If Pos1 > 0 Then
                MTLText = Mid$(STR, CmdPos + 1, Pos1 - CmdPos - 1)
                cmdMTLRemote = "MTL," & MTLText
            Else
                cmdMTLRemote = ""
            End If
        Else
            cmdMTLRemote = ""
        End If
        ' Clearing the buffer means the next command's search for its echo cannot find text left
        ' from this reply.
        RxMessageOUT = "" ' NON ELIMINARE

        Exit Function
GestErr:
    End Function

    ''' <summary>
    ''' invia il comando MTL di scrittura del numero di serie
    ''' </summary>
    ''' <returns>MTLWOK se lo strumento conferma, altrimenti MTLWKO</returns>
    Private Function cmdMTLW(ByVal strSerial As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo GestErr
        Dim rispMTL As String

        TxMessage = ""

        cmdMTLW = ""
        ' The serial number is padded with zeros and cut to its last five characters. For example,
        ' "42" becomes "00042" and "123456" becomes "23456".
        TxMessage = CharUsedForComm & ">MTL" & Right("00000" & strSerial, 5)
        WriteSerial(CallingFormName)
        ' A failed read returns the empty string set above, not MTLWKO.
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        rispMTL = RxMessage
        ' MTLWOK is returned only when the first ten characters of the reply equal this
        ' acknowledgement text exactly. Every other reply gives MTLWKO.
        If Mid(rispMTL, 1, 10) = "MTL:>*!" & ControlChars.CrLf Then
            cmdMTLW = "MTLWOK"
        Else
            cmdMTLW = "MTLWKO"
        End If
        RxMessage = ""

        Exit Function
GestErr:
    End Function

#Region "NLT old"
    ''' <summary>
    ''' invia e riceve il comando NLT
    ''' </summary>
    ''' <returns>la Stringa di risposta</returns>
    Private Function cmdNLTOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo GestErr
        Dim rispNLT As String
        Dim Sep1 As Integer, Sep2 As Integer

        TxMessage = ""

        cmdNLTOLD = ""
        TxMessage = CharUsedForComm & "=NLT"
        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        rispNLT = RxMessage
        If Mid(rispNLT, 1, 4) = "NLT:" Then
            ' The reply starts with "NLT:", so Sep1 is always 4 here.
            Sep1 = InStr(rispNLT, ":")
            Sep2 = InStr(Sep1 + 1, rispNLT, ControlChars.CrLf)
            If Sep2 > 0 Then
                ' The value runs from after the colon to three characters before the CRLF. For
                ' example, with the colon at 4 and the CRLF at 14, it is characters 5 to 10. CInt
                ' then drops leading zeros, and a non-numeric value jumps to GestErr, which
                ' returns an empty string.
                Dim rilevazione As String = Mid$(rispNLT, Sep1 + 1, Sep2 - Sep1 - 4)
                cmdNLTOLD = "NLT," & CInt(rilevazione)
            Else
                cmdNLTOLD = ""
            End If
        Else
            cmdNLTOLD = ""
        End If
        RxMessage = ""

        Exit Function
GestErr:
    End Function

    ' ''' <summary>
    ' ''' invia e riceve il comando NLT in forma estesa
    ' ''' </summary>
    ' ''' <returns>la Stringa di risposta</returns>
    Private Function cmdNLT(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo GestErr
        Dim rispNLT As String
        ' The TCPIP path frames the command as "C*SNG", then the destination, then the command,
        ' then "*!". Every other caller uses the plain serial command below.
        If CallingFormName = "TCPIP" Then
            Dim pos1 As Integer
            Dim pos2 As Integer
            TxMessage = ""

            cmdNLT = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=NLT" & "*!"
            ' RxON is set before sending, so a reply that arrives early is still collected.
            RxON = True
            WriteSerial(CallingFormName)

            Dim newThread As New Thread(AddressOf ricevi)
            ' ricevi runs on its own thread with the terminator "*!" plus CRLF as its argument.
            ' This thread waits, pumping UI messages every 200 ms, until something clears RxON.
            newThread.Start("*!" & ControlChars.CrLf)

            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
            rispNLT = RxMessage
            If (InStr(rispNLT, "C*SNG" & DeviceDestination & "NLT:") > 0) Then
                ' pos1 is the first colon anywhere in the reply. The value ends one character
                ' before the following "*!". For example, with the colon at 20 and "*!" at 27, the
                ' value is characters 21 to 25.
                pos1 = InStr(rispNLT, ":")
                pos2 = InStr(pos1 + 1, rispNLT, "*!")
                Dim lettura As String
                If pos2 > 0 Then
                    lettura = Mid$(rispNLT, pos1 + 1, pos2 - pos1 - 2)
                    cmdNLT = "NLT," & CInt(lettura)
                Else
                    cmdNLT = ""
                End If
            Else
                cmdNLT = ""
            End If
            RxMessage = ""
            Exit Function
        End If

        Dim Sep1 As Integer, Sep2 As Integer

        TxMessage = ""

        cmdNLT = ""
        ' For non-TCPIP callers, this sends the same command and parses the reply exactly as
        ' cmdNLTOLD does.
        TxMessage = CharUsedForComm & "=NLT"
        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        rispNLT = RxMessage
        If Mid(rispNLT, 1, 4) = "NLT:" Then
            Sep1 = InStr(rispNLT, ":")
            Sep2 = InStr(Sep1 + 1, rispNLT, ControlChars.CrLf)
            If Sep2 > 0 Then
                Dim rilevazione As String = Mid$(rispNLT, Sep1 + 1, Sep2 - Sep1 - 4)
                cmdNLT = "NLT," & CInt(rilevazione)

            Else
                cmdNLT = ""
            End If
        Else
            cmdNLT = ""
        End If
        RxMessage = ""

        Exit Function
GestErr:
    End Function
#End Region
    ' '' <summary>
    ' '' Invia e riceve il comando NLT attraverso una comunicazione con GSM
    ' '' </summary>
    Private Function cmdNLTRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo GestErr

        Dim STR As String, CmdPos As Integer, Pos1 As Integer, NLTText As String
        Dim TimeOut As Integer
        If FromScheduling Then TimeOut = 6 Else TimeOut = 3
        Dim ScheduleCount As Long = 0
        Do
            TxMessageOUT = ""
            cmdNLTRemote = ""
            TxMessageOUT = CharUsedForComm & "=NLT"

            WriteModemGSM(TxMessageOUT & ControlChars.CrLf, CallingFormName)
            ' The retry rules match cmdMTLRemote: up to six attempts when scheduled, and one
            ' attempt otherwise.
            If Not ReadModemGSM(TimeOut, False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then ' usato primo giro senza schedule e 6 con schedule
                If FromScheduling Then
                    ScheduleCount += 1
                    If ScheduleCount >= 6 Then
                        Exit Function
                    End If
                    RxMessageOUT = ""
                    Continue Do
                Else
                    Exit Function
                End If
            Else
                If FromScheduling Then
                    If InStr(1, RxMessageOUT, CharUsedForComm & "=NLT") > 0 Then
                        RxMessageOUT = Mid$(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "=NLT"))
                        Exit Do
                    Else
                        ScheduleCount += 1
                        If ScheduleCount >= 6 Then
                            Exit Do
                        End If
                    End If
                Else
                    Exit Do
                End If
            End If

        Loop While True

        STR = RxMessageOUT
        If Mid$(STR, 1, 5) = CharUsedForComm & "=NLT" Then
            CmdPos = 11
            Pos1 = InStr(CmdPos + 1, STR, ControlChars.CrLf)
            If Pos1 > 0 Then
                ' The reading runs from character 12 to just before the first CRLF after it. CInt
                ' turns it into an integer, and non-numeric text ends in GestErr with an empty
                ' result.
                NLTText = Mid$(STR, CmdPos + 1, Pos1 - CmdPos - 1)
                cmdNLTRemote = "NLT," & CInt(NLTText)
            Else
                cmdNLTRemote = ""
            End If
        Else
            cmdNLTRemote = ""
        End If
        RxMessageOUT = "" ' NON ELIMINARE

        Exit Function
GestErr:
    End Function
    ' '<summary>
    ' 'Riceve il messaggio di richiesta dell modello dell firmware
    ' '</summary>
    ' '<param name="Extended">If true gives extended return else only version</param>
    ' ''' <returns>Stringa restituita dallo strumento</returns>
    Private Function cmdVEROLD(Optional ByVal CallingFormName As String = "", Optional ByVal Extended As Boolean = False) As String
        On Error GoTo GestErr
        Dim sep1 As Integer, sep2 As Integer
        Dim verStr As String

        TxMessage = ""

        cmdVEROLD = ""
        TxMessage = CharUsedForComm & "=VER"


        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        verStr = RxMessage

        If Mid(verStr, 1, 4) = "VER:" Then
            sep1 = InStr(verStr, ":")
            sep2 = InStr(sep1 + 1, verStr, ControlChars.CrLf)
            If sep2 > 0 Then
                Dim VERLOC As String
                If Extended Then
                    ' The extended form keeps everything between the colon and the CRLF. The short
                    ' form keeps only the four characters after the colon, even if the CRLF comes
                    ' sooner.
                    VERLOC = Mid$(verStr, sep1 + 1, sep2 - sep1 - 1)
                Else
                    VERLOC = Mid$(verStr, sep1 + 1, 4)
                End If
                cmdVEROLD = "VER," & VERLOC
            Else
                cmdVEROLD = ""
            End If
        Else
            cmdVEROLD = ""
        End If

        RxMessage = ""

        Exit Function
GestErr:
    End Function

    ''' <summary>
    ''' Riceve il messaggio di richiesta del modello del firmware
    ''' </summary>
    ''' <returns>Stringa restituita dallo strumento. Se extended esteso altrimenti EST-xx.yy.xx driver.fw</returns>
    Private Function cmdVER(Optional ByVal CallingFormName As String = "", Optional ByVal Extended As Boolean = False, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo GestErr
        Dim sep1 As Integer, sep2 As Integer, sep3 As Integer, sep4 As Integer
        Dim verStr As String

        If CallingFormName = "TCPIP" Then

            TxMessage = ""

            cmdVER = ""
            ' As in cmdNLT, the request is framed for the destination, and this thread waits for
            ' RxON to clear before reading.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=VER" & "*!"
            RxON = True
            WriteSerial(CallingFormName)

            Dim newThread As New Thread(AddressOf ricevi)
            newThread.Start("*!" & ControlChars.CrLf)

            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While
            If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
            verStr = RxMessage
            ' The frame header is searched for anywhere in the reply, but sep1 is the first colon
            ' in the whole reply.
            If InStr(verStr, "C*SNG" & DeviceDestination & "VER:") > 0 Then  'Example C*SNG005238VER:00-00-00 driver & NAN firmware
                sep1 = InStr(verStr, ":")
                sep2 = InStr(sep1 + 1, verStr, ControlChars.CrLf)
                If sep2 > 0 Then
                    Dim VERLOC As String
                    If Extended Then
                        VERLOC = Mid$(verStr, sep1 + 1, sep2 - sep1 - 1)
                    Else
                        ' The short form keeps the text up to the second dot after the colon. For
                        ' example, "12.34.56 x" gives "12.34". With fewer than two dots, it falls
                        ' back to the first four characters after the colon.
                        sep3 = InStr(sep1 + 1, verStr, ".")

                        If sep3 > 0 Then
                            sep4 = InStr(sep3 + 1, verStr, ".")
                            If sep4 > 0 Then
                                VERLOC = Mid$(verStr, sep1 + 1, sep4 - sep1 - 1)
                            Else
                                VERLOC = Mid$(verStr, sep1 + 1, 4)
                            End If

                        Else
                            VERLOC = Mid$(verStr, sep1 + 1, 4)
                        End If
                    End If
                    cmdVER = "VER," & VERLOC
                Else
                    cmdVER = ""
                End If
            Else
                cmdVER = ""
            End If

            RxMessage = ""

            Exit Function

        End If

        TxMessage = ""

        cmdVER = ""
        TxMessage = CharUsedForComm & "=VER"


        WriteSerial(CallingFormName)
        ' Apart from the framing, the non-TCPIP path parses the reply the same way as the TCPIP
        ' path above.
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        verStr = RxMessage
        If Mid(verStr, 1, 4) = "VER:" Then 'Example C>VER:00-00-00 driver & NAN firmware
            sep1 = InStr(verStr, ":")
            sep2 = InStr(sep1 + 1, verStr, ControlChars.CrLf)
            If sep2 > 0 Then
                Dim VERLOC As String
                If Extended Then
                    VERLOC = Mid$(verStr, sep1 + 1, sep2 - sep1 - 1)
                Else
                    sep3 = InStr(sep1 + 1, verStr, ".")

                    If sep3 > 0 Then
                        sep4 = InStr(sep3 + 1, verStr, ".")
                        If sep4 > 0 Then
                            VERLOC = Mid$(verStr, sep1 + 1, sep4 - sep1 - 1)
                        Else
                            VERLOC = Mid$(verStr, sep1 + 1, 4)
                        End If

                    Else
                        VERLOC = Mid$(verStr, sep1 + 1, 4)
                    End If
                End If
                cmdVER = "VER," & VERLOC
            Else
                cmdVER = ""
            End If
        Else
            cmdVER = ""
        End If

        RxMessage = ""

        Exit Function
GestErr:
    End Function

    ''' <summary>
    '''  Riceve il messaggio di richiesta della versione del firmware
    ''' </summary>
    ''' <returns>Stringa restituita dallo strumento</returns>
    Private Function cmdVERRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo GestErr
        Dim TimeOut As Integer
        Dim STR As String, CmdPos As Integer, Pos1 As Integer, VERText As String
        If FromScheduling Then TimeOut = 6 Else TimeOut = 3
        Dim ScheduleCount As Long = 0
        Do
            TxMessageOUT = ""
            cmdVERRemote = ""
            TxMessageOUT = CharUsedForComm & "=VER"

            WriteModemGSM(TxMessageOUT & ControlChars.CrLf, CallingFormName)
            ' The retry and echo-trimming rules match cmdMTLRemote.
            If Not ReadModemGSM(TimeOut, False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then
                If FromScheduling Then
                    ScheduleCount += 1
                    If ScheduleCount >= 6 Then
                        Exit Function
                    End If
                    RxMessageOUT = ""
                    Continue Do
                Else
                    Exit Function
                End If
            Else
                If FromScheduling Then
                    If InStr(1, RxMessageOUT, CharUsedForComm & "=VER") > 0 Then
                        RxMessageOUT = Mid$(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "=VER"))
                        Exit Do
                    Else
                        ScheduleCount += 1
                        If ScheduleCount >= 6 Then
                            Exit Do
                        End If
                    End If
                Else
                    Exit Do
                End If
            End If

        Loop While True


        STR = RxMessageOUT
        If Mid$(STR, 1, 5) = CharUsedForComm & "=VER" Then
            CmdPos = 11
            Pos1 = InStr(CmdPos + 1, STR, ControlChars.CrLf)
            If Pos1 > 0 Then
                ' Pos1 only confirms that a CRLF follows position 12. The version is always the
                ' four characters starting at 12, whatever their content.
                VERText = Mid$(STR, CmdPos + 1, 4)
                cmdVERRemote = "VER," & VERText
            Else
                cmdVERRemote = ""
            End If
        Else
            cmdVERRemote = ""
        End If
        RxMessageOUT = "" ' NON ELIMINARE

        Exit Function
GestErr:
    End Function

    ''' <summary>
    ''' copia da cmdVER
    ''' </summary>
    Private Function cmdAPL(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo GestErr


        ' The TCPIP path uses the same framing and RxON wait as cmdVER.
        If CallingFormName = "TCPIP" Then

            TxMessage = ""

            cmdAPL = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=APL" & "*!"
            RxON = True
            WriteSerial(CallingFormName)

            Dim newThread As New Thread(AddressOf ricevi)
            newThread.Start("*!" & ControlChars.CrLf)

            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While
            If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
            Dim verStr As String = RxMessage
            ' The command only checks for the framed "APL:" acknowledgement, with no payload, so
            ' the result is APLOK or APLKO. A failed read returns an empty string instead.
            If InStr(verStr, "C*SNG" & DeviceDestination & "APL:") > 0 Then
                cmdAPL = "APLOK"
            Else
                cmdAPL = "APLKO"
            End If
            RxMessage = ""

            Exit Function

        End If

        TxMessage = ""

        cmdAPL = ""
        TxMessage = CharUsedForComm & "=APL"
        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        Dim verStr1 As String = RxMessage
        ' Outside TCPIP, the acknowledgement must be at the very start of the reply.
        If Mid(verStr1, 1, 4) = "APL:" Then
            cmdAPL = "APLOK"
        Else
            cmdAPL = "APLKO"
        End If
        RxMessage = ""

        Exit Function
GestErr:
    End Function
#Region "ORG old"
    ' '<summary>
    ' 'Riceve il comando di richiesta dell'ora dell'orologio RTC, anno, mese, giorno, ora, minuti , secondi, weekday 1-7; Mon-San
    ' '</summary>
    ' '<returns>Ora RTC es. ORG,99,03,28,19,55,3</returns>
    Private Function cmdORGOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo GestErr
        Dim sep1 As Integer, sep2 As Integer
        Dim LOCstr As String
        TxMessage = ""

        cmdORGOLD = ""
        TxMessage = CharUsedForComm & "<ORG"

        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & ControlChars.CrLf) Then Exit Function
        LOCstr = RxMessage
        If Mid(LOCstr, 1, 4) = "ORG:" Then
            sep1 = InStr(LOCstr, ":")
            sep2 = InStr(sep1 + 1, LOCstr, ControlChars.CrLf)
            If sep2 > 0 Then
                ' As in cmdNLTOLD, the field stops three characters before the CRLF.
                Dim rilevazione As String = Mid$(LOCstr, sep1 + 1, sep2 - sep1 - 4)
                ' The date and time are taken by fixed positions: 1-2, 4-5, 7-8, 12-13, 15-16,
                ' 18-19, 26 and 32-33, joined with commas. Mid$ past the end of the string returns
                ' an empty string, so a short reply gives empty fields rather than an error.
                cmdORGOLD = "ORG," & Mid$(rilevazione, 1, 2) & "," & Mid$(rilevazione, 4, 2) & "," & Mid$(rilevazione, 7, 2) & "," & Mid$(rilevazione, 12, 2) & "," & Mid$(rilevazione, 15, 2) & "," & Mid$(rilevazione, 18, 2) & "," & Mid$(rilevazione, 26, 1) & "," & Mid$(rilevazione, 32, 2)
            Else
                cmdORGOLD = ""
            End If
        Else
            cmdORGOLD = ""
        End If
        RxMessage = ""
        Exit Function
GestErr:
    End Function
#End Region

End Class
