' Builds waypoint and GPRS IP parameter commands, sends them and turns each device reply into a
' result string for the caller. The direct path sets the shared TxMessage field, calls WriteSerial
' and ReadSerial, and then parses RxMessage. For the "TCPIP" caller it also adds a routing prefix
' and waits on a ricevi thread until RxON clears. The Remote variants use TxMessageOUT and
' RxMessageOUT with WriteModemGSM and ReadModemGSM, and retry when called from scheduling. Each
' method clears its receive field after parsing and returns an empty string when no reply arrives
' or an error is raised.
Imports System.Threading
Imports System.Windows.Forms
Partial Public Class NaNoProtocol
    Implements _NaNoProtocol





#Region "Class NaNoProtocol.WAY - Queries, set or delete a waypoint."
    ''' <summary>
    ''' Queries one waypoint. Num is cut to three digits with Right("000" &amp; Num, 3), so "7"
    ''' becomes "007" and "1234" becomes "234". A good reply comes back as CharUsedForComm &amp;
    ''' "&lt;WAY," followed by the text after the reply's first colon. Every failure returns an
    ''' empty string.
    ''' </summary>
    Private Function cmdWAY(ByVal Num As String,
                                Optional ByVal CallingFormName As String = "",
                                Optional ByVal DeviceDestination As String = "",
                                Optional ByVal DeviceSource As String = "") As String

        '-------------------------------------------
        'Num = Waypoint number
        '-------------------------------------------

        Dim Answer As String

        Dim NumChar As Integer
        Dim NumChar2 As Integer
        Dim PreString As String
        Dim RxString As String

        Dim rxthread As Thread


        ' Any runtime error, for example from ReadSerial or the string functions, jumps to the
        ' label at the end and returns Answer as it stands.
        On Error GoTo err_Renamenu

        ' The "TCPIP" caller needs the fixed routing prefix and DeviceDestination around the
        ' command, and a background receiver thread. Every other caller uses the plain serial
        ' framing in the Else branch.
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            Answer = ""
            ' Unlike the serial branch, the terminator "*!" is added here, because no vbCrLf is
            ' appended on this link.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<WAY" & Right("000" & Num, 3) & "*!" 'vbCrLf via TCP/IP not serial

            ' RxON is raised before the write so that the wait loop below has a flag to watch.
            ' This method never clears it, so the loop ends only when something else sets it to
            ' False.
            RxON = True
            Call WriteSerial(CallingFormName)

            rxthread = New System.Threading.Thread(AddressOf ricevi)

            ' The expected terminator "*!" & vbCrLf is passed as the thread's start argument.
            rxthread.Start("*!" & vbCrLf)
            ' wait for the thread to assign the value

            Do While (RxON)
                ' DoEvents keeps the form responsive while this thread polls RxON every 200 ms.
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return (Answer)
            Else
                ' A reply is accepted only if it contains the routing prefix, DeviceDestination
                ' and "WAY:". The parse then starts at the first colon anywhere in the reply.
                PreString = RxMessage
                If InStr(PreString, "C*SNG" & DeviceDestination & "WAY:", CompareMethod.Binary) > 0 Then
                    'Begin from:
                    NumChar = InStr(PreString, ":", CompareMethod.Binary)
                    'Search "CrLf"
                    NumChar2 = InStr(NumChar + 1, PreString, vbCrLf, CompareMethod.Binary)
                    ' A reply with no vbCrLf after the colon counts as incomplete and gives an
                    ' empty answer.
                    If NumChar2 > 0 Then
                        ' Everything after the colon is kept, terminator included. Trim removes
                        ' only spaces, so for "WAY:ABC*!" & vbCrLf the colon is at 4 and RxString
                        ' is "ABC*!" & vbCrLf.
                        RxString = Mid(PreString, NumChar + 1)
                        Answer = CharUsedForComm & "<WAY," & Trim(RxString)
                    Else
                        Answer = ""
                    End If
                Else
                    Answer = ""
                End If

                ' RxMessage is shared, so it is cleared after use to keep a stale reply out of the
                ' next command.
                RxMessage = ""
                Return (Answer)
            End If


        Else

            ' Both shared buffers are reset first, because WriteSerial receives only the form name
            ' and sends whatever TxMessage holds.
            RxMessage = ""
            TxMessage = ""
            Answer = ""

            TxMessage = CharUsedForComm & "<WAY" & Right("000" & Num, 3)

            Call WriteSerial(CallingFormName)

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return (Answer)
            Else
                PreString = RxMessage
                ' On the direct link the reply must start with "WAY:", whereas the TCP/IP branch
                ' above accepts the marker at any position.
                If Mid(PreString, 1, 4) = "WAY:" Then
                    'Begin from:
                    NumChar = InStr(PreString, ":", CompareMethod.Binary)
                    'Search "CrLf"
                    NumChar2 = InStr(NumChar + 1, PreString, vbCrLf, CompareMethod.Binary)
                    If NumChar2 > 0 Then
                        RxString = Mid(PreString, NumChar + 1)
                        Answer = CharUsedForComm & "<WAY," & Trim(RxString)
                    Else
                        Answer = ""
                    End If
                Else
                    Answer = ""
                End If

                RxMessage = ""
                Return (Answer)
            End If
        End If

' Reached only through On Error. Answer keeps whatever it held when the error occurred.
err_Renamenu:
        Return (Answer)
    End Function
    ''' <summary>
    ''' Queries a waypoint over the GSM modem. A scheduled call waits 6 s per attempt and sends up
    ''' to six times. An interactive call waits 3 s and sends once. A good reply becomes "WAY,"
    ''' followed by the reply text from the eighth character onward.
    ''' </summary>
    Private Function cmdWAYRemote(ByVal Num As String,
                                      Optional ByVal FromScheduling As Boolean = False,
                                      Optional ByVal CallingFormName As String = "") As String
        '-------------------------------------------
        'Num = Waypoint number
        '-------------------------------------------

        Dim Answer As String

        Dim NumChar As Integer
        Dim NumChar2 As Integer
        Dim PreString As String
        Dim RxString As String

        Dim TimeOut As Integer

        Dim Ind As Long


        On Error GoTo err_Renamenu

        'Timeout
        If FromScheduling Then
            TimeOut = 6 'sec
        Else
            TimeOut = 3 'sec
        End If


        ' Ind counts failed attempts and is used only when FromScheduling is True. The sixth
        ' failure ends the retries, so at most six commands are sent.
        Ind = 0
        ' The loop has no condition of its own. It ends only through Exit Do, Return, or the error
        ' handler.
        Do
            TxMessageOUT = ""
            Answer = ""

            TxMessageOUT = CharUsedForComm & "<WAY" & Right("000" & Num, 3)

            ' The modem write adds vbCrLf explicitly, which the serial command above does not.
            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

            'Wait RxMessage
            If ReadModemGSM(TimeOut, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                ' On a timeout, a scheduled call clears RxMessageOUT and resends. For example,
                ' five timeouts raise Ind to 5 and allow a sixth try, and a sixth timeout returns
                ' the empty Answer. An interactive call gives up at once.
                If FromScheduling Then
                    Ind = Ind + 1
                    If Ind >= 6 Then
                        Return (Answer)
                    Else
                        RxMessageOUT = ""
                        GoTo try_one_more
                    End If
                Else
                    Return (Answer)
                End If
            Else
                If FromScheduling Then
                    ' A scheduled reply may carry leading noise, so it is accepted only if the
                    ' echoed CharUsedForComm & "<WAY" appears somewhere in it. Otherwise it counts
                    ' as a failed attempt.
                    If InStr(1, RxMessageOUT, CharUsedForComm & "<WAY", CompareMethod.Binary) > 0 Then
                        ' Keeps the text from the start of the echoed "<WAY" prefix, so the
                        ' text kept begins with that prefix.
                        RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<WAY", CompareMethod.Binary))
                        Exit Do
                    Else
                        Ind = Ind + 1
                        If Ind >= 6 Then
                            ' After six unmatched replies the loop exits with RxMessageOUT
                            ' unchanged. The prefix check below then normally yields an empty
                            ' answer.
                            Exit Do
                        Else
                            GoTo try_one_more
                        End If
                    End If
                Else
                    ' An interactive call takes the first reply as it is, with no search for the
                    ' echoed prefix.
                    Exit Do
                End If
            End If

' Target of the retry jumps. Control goes straight to Loop and sends the command again.
try_one_more:
        Loop

        PreString = RxMessageOUT

        ' This compares five characters, so it can match only when CharUsedForComm is a single
        ' character followed by "<WAY".
        If Mid(PreString, 1, 5) = CharUsedForComm & "<WAY" Then
            ' Seven characters are skipped, and the text from the eighth character onward becomes
            ' the data.
            NumChar = 7
            NumChar2 = InStr(NumChar + 1, PreString, vbCrLf, CompareMethod.Binary)
            If NumChar2 > 0 Then
                RxString = Mid(PreString, NumChar + 1)
                ' Unlike cmdWAY, no Trim is applied, and the text keeps whatever follows position
                ' 7, including the terminator.
                Answer = "WAY," & RxString
            Else
                Answer = ""
            End If
        Else
            Answer = ""
        End If

        ' RxMessageOUT is shared with the other modem commands, so it is cleared once parsed.
        RxMessageOUT = ""

        cmdWAYRemote = Answer
        Exit Function

err_Renamenu:
        cmdWAYRemote = Answer
        Exit Function

    End Function
    ''' <summary>
    ''' Writes one waypoint, or sends the special "999" request, over the serial link. It returns
    ''' "WAYWOK" when the device's acknowledgement is found and "WAYWKO" when it is not. An empty
    ''' string means no reply arrived or an error occurred.
    ''' </summary>
    Private Function cmdWAYWOLD(ByVal Num As String,
                            Optional ByVal Tour As String = "",
                            Optional ByVal Tag As String = "",
                            Optional ByVal Description As String = "",
                            Optional ByVal Delta As String = "",
                            Optional ByVal CallingFormName As String = "") As String
        '---------------------------------------------------------------
        Dim Answer As String
        Dim Answer2 As String


        Dim ind As Long


        Dim strINI As String

        Dim SndKey As String

        Dim IsOK As Boolean


        On Error GoTo err_CmdName

        IsOK = False
        SndKey = ""
        strINI = ""
        ' This makes a 120-character filler of Chr(&HFF), used to pad Description to its fixed
        ' width.
        For ind = 1 To 120
            strINI = strINI & Chr(&HFF)
        Next ind


        TxMessage = ""
        Answer = ""

        ' Num "999" sends the short "=WAY999" form, with no tour, tag, description or delta.
        If Num = "999" Then
            TxMessage = CharUsedForComm & "=WAY999"
            SndKey = "*!" & vbCrLf
        Else
            ' This is a fixed-width record: Num and Tour as three digits, Tag zero-padded to
            ' TAGSIZE, Description padded or cut to 120 characters, and Delta as six digits. For
            ' example, Tour "5" becomes "005" and Delta "42" becomes "000042". Right gives back
            ' the whole padded string when it is shorter than TAGSIZE.
            TxMessage = CharUsedForComm & ">WAY" & _
                        Right("000" & Num, 3) & _
                        Right("000" & Tour, 3) & _
                        Right("0000000000" & Tag, TAGSIZE) & _
                        Left(Description & strINI, 120) & _
                        Right("000000" & Delta, 6)
            SndKey = "*!" & vbCrLf
        End If

        ' TxMessage must be complete before this call, which receives only the form name.
        Call WriteSerial(CallingFormName)

        'Wait RxMessage
        If ReadSerial(False, CallingFormName, TAGSIZE, SndKey) = False Then
            Return (Answer)
        Else
            Answer2 = RxMessage

            IsOK = False
            ' Each form of the command has its own acknowledgement. "999" expects "WAY:ALL=*!" and
            ' a record write expects "WAY:>*!", each followed by vbCrLf, anywhere in the reply.
            If Num = "999" Then
                If InStr(Answer2, "WAY:ALL=*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                    IsOK = True
                Else
                    IsOK = False
                End If
            Else
                If InStr(Answer2, "WAY:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                    IsOK = True
                Else
                    IsOK = False
                End If
            End If

            If IsOK = True Then

                Answer = "WAYWOK"

            Else

                Answer = "WAYWKO"

            End If

            ' The shared receive buffer is cleared only when a reply was read. The timeout path
            ' above returns without touching it.
            RxMessage = ""
            cmdWAYWOLD = Answer
            Exit Function
        End If

err_CmdName:
        cmdWAYWOLD = Answer
        Exit Function

    End Function
    ''' <summary>
    ''' Waypoint write with the same record layout and result tokens as cmdWAYWOLD. It adds the
    ''' "TCPIP" branch, which wraps the record in the routing prefix and DeviceDestination and uses
    ''' the receiver thread handshake.
    ''' </summary>
    Private Function cmdWAYW(ByVal Num As String,
                                Optional ByVal Tour As String = "",
                                Optional ByVal Tag As String = "",
                                Optional ByVal Description As String = "",
                                Optional ByVal Delta As String = "",
                                Optional ByVal CallingFormName As String = "",
                                Optional ByVal DeviceDestination As String = "",
                                Optional ByVal DeviceSource As String = "") As String
        '---------------------------------------------------------------
        Dim Answer As String
        Dim Answer2 As String


        Dim ind As Long


        Dim strINI As String

        Dim SndKey As String

        Dim IsOK As Boolean


        Dim rxthread As Thread

        On Error GoTo err_CmdName

        IsOK = False
        SndKey = ""
        strINI = ""
        For ind = 1 To 120
            strINI = strINI & Chr(&HFF)
        Next ind


        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            Answer = ""

            If Num = "999" Then
                ' On TCP/IP the "*!" terminator is part of TxMessage. The serial branch instead
                ' passes it to ReadSerial as SndKey.
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=WAY999" & "*!"
            Else
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">WAY" & _
                            Right("000" & Num, 3) & _
                            Right("000" & Tour, 3) & _
                            Right("0000000000" & Tag, TAGSIZE) & _
                            Left(Description & strINI, 120) & _
                            Right("000000" & Delta, 6) & "*!"
            End If

            ' RxON must be True before the receiver thread starts. The wait loop below runs until
            ' it is cleared elsewhere.
            RxON = True
            Call WriteSerial(CallingFormName)

            rxthread = New System.Threading.Thread(AddressOf ricevi)

            rxthread.Start("*!" & vbCrLf)
            ' wait for the thread to assign the value

            Do While (RxON)
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return (Answer)
            Else
                Answer2 = RxMessage

                IsOK = False
                ' The acknowledgements here must carry the routing prefix and DeviceDestination
                ' but are not followed by vbCrLf in the search string. The serial branch below is
                ' the reverse.
                If Num = "999" Then
                    If InStr(Answer2, "C*SNG" & DeviceDestination & "WAY:ALL=" & "*!", CompareMethod.Binary) > 0 Then
                        IsOK = True
                    Else
                        IsOK = False
                    End If
                Else
                    If InStr(Answer2, "C*SNG" & DeviceDestination & "WAY:>" & "*!", CompareMethod.Binary) > 0 Then
                        IsOK = True
                    Else
                        IsOK = False
                    End If
                End If

                If IsOK = True Then

                    Answer = "WAYWOK"

                Else

                    Answer = "WAYWKO"

                End If

                RxMessage = ""
                cmdWAYW = Answer
                Exit Function
            End If


        Else

            ' The serial branch matches cmdWAYWOLD step for step, including the TAGSIZE argument
            ' to ReadSerial.
            TxMessage = ""
            Answer = ""

            If Num = "999" Then
                TxMessage = CharUsedForComm & "=WAY999"
                SndKey = "*!" & vbCrLf
            Else
                TxMessage = CharUsedForComm & ">WAY" & _
                            Right("000" & Num, 3) & _
                            Right("000" & Tour, 3) & _
                            Right("0000000000" & Tag, TAGSIZE) & _
                            Left(Description & strINI, 120) & _
                            Right("000000" & Delta, 6)
                SndKey = "*!" & vbCrLf
            End If

            Call WriteSerial(CallingFormName)

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, TAGSIZE, SndKey) = False Then
                Return (Answer)
            Else
                Answer2 = RxMessage

                IsOK = False
                If Num = "999" Then
                    If InStr(Answer2, "WAY:ALL=*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                        IsOK = True
                    Else
                        IsOK = False
                    End If
                Else
                    If InStr(Answer2, "WAY:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                        IsOK = True
                    Else
                        IsOK = False
                    End If
                End If

                If IsOK = True Then

                    Answer = "WAYWOK"

                Else

                    Answer = "WAYWKO"

                End If

                RxMessage = ""
                cmdWAYW = Answer
                Exit Function
            End If
        End If

err_CmdName:
        Return (Answer)
    End Function
    ''' <summary>
    ''' Waypoint write over the GSM modem. It uses the same record layout and retry rules as
    ''' cmdWAYRemote: six tries of 6 s for scheduled calls, one try of 3 s otherwise. It returns
    ''' "WAYWOK" on a confirmed echo and an empty string in every other case, never "WAYWKO".
    ''' </summary>
    Private Function cmdWAYWRemote(ByVal Num As String,
                                       Optional ByVal Tour As String = "",
                                       Optional ByVal Tag As String = "",
                                       Optional ByVal Description As String = "",
                                       Optional ByVal Delta As String = "",
                                       Optional ByVal FromScheduling As Boolean = False,
                                       Optional ByVal CallingFormName As String = "") As String
        Dim Answer As String
        Dim Answer2 As String


        Dim ind As Long

        Dim Numchar As Integer
        Dim NumChar2 As Integer

        Dim SndKey As String
        Dim TimeOut As Integer

        Dim StrTEMP2 As String
        Dim IsOK As Boolean


        Answer2 = ""
        ' This gives the same 120-character Chr(&HFF) filler as the loop-built strINI in cmdWAYW.
        StrTEMP2 = New String(Chr(&HFF), 120)
        IsOK = False
        SndKey = ""

        On Error GoTo err_CmdName


        'Timeout
        If FromScheduling Then
            TimeOut = 6 'sec
        Else
            TimeOut = 3 'sec
        End If

        ind = 0
        Do
            TxMessageOUT = ""
            Answer = ""

            ' The command is rebuilt on every attempt, because TxMessageOUT is cleared at the top
            ' of each pass.
            If Num = "999" Then
                TxMessageOUT = CharUsedForComm & "=WAY999"
                SndKey = "*!" & vbCrLf
            Else
                TxMessageOUT = CharUsedForComm & ">WAY" & _
                            Right("000" & Num, 3) & _
                            Right("000" & Tour, 3) & _
                            Right("0000000000" & Tag, TAGSIZE) & _
                            Left(Description & StrTEMP2, 120) & _
                            Right("000000" & Delta, 6)
                SndKey = "*!" & vbCrLf
            End If


            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

            'Wait RxMessage
            If ReadModemGSM(TimeOut, False, CallingFormName, 0, SndKey) = False Then
                ' A timeout on a scheduled call counts toward the six attempts. An interactive
                ' timeout returns an empty string at once.
                If FromScheduling Then
                    ind = ind + 1
                    If ind >= 6 Then
                        Return (Answer)
                    Else
                        RxMessageOUT = ""
                        GoTo try_one_more
                    End If
                Else
                    Return (Answer)
                End If
            Else
                ' A scheduled reply counts only if it starts with the echoed CharUsedForComm &
                ' "=WAY" or ">WAY", matching the form sent, and contains "*!" & vbCrLf. Anything
                ' else uses up an attempt.
                If FromScheduling Then
                    Answer2 = RxMessageOUT
                    IsOK = False
                    If Num = "999" Then
                        If Mid(Answer2, 1, 5) = CharUsedForComm & "=WAY" And InStr(Answer2, "*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                            IsOK = True
                        Else
                            IsOK = False
                        End If
                    Else
                        If Mid(Answer2, 1, 5) = CharUsedForComm & ">WAY" And InStr(Answer2, "*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                            IsOK = True
                        Else
                            IsOK = False
                        End If
                    End If
                    ' With a one-character CharUsedForComm and the echo at the start, "WAY" is
                    ' found at 3, and 3 - 1 - 1 = 1, so the reply is kept whole.
                    If IsOK Then
                        ' Keeps the text starting at the prefix before the first "WAY" in the reply.
                        RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, "WAY", CompareMethod.Binary) - 1 - Len(CharUsedForComm))
                        Exit Do
                    Else
                        ind = ind + 1
                        If ind >= 6 Then
                            Exit Do
                        Else
                            GoTo try_one_more
                        End If
                    End If
                Else
                    Exit Do
                End If
            End If

try_one_more:
        Loop

        ' This validation runs on every path out of the loop. An interactive reply is checked here
        ' for the first time, and a scheduled one is checked again.
        Answer2 = RxMessageOUT


        IsOK = False
        If Num = "999" Then
            If Mid(Answer2, 1, 5) = CharUsedForComm & "=WAY" And InStr(Answer2, "*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                IsOK = True
            Else
                IsOK = False
            End If
        Else
            If Mid(Answer2, 1, 5) = CharUsedForComm & ">WAY" And InStr(Answer2, "*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                IsOK = True
            Else
                IsOK = False
            End If
        End If
        If IsOK Then

            ' Seven characters are skipped, and the answer is "WAYWOK" only if a vbCrLf follows
            ' from position 8 onward.
            Numchar = 7
            NumChar2 = InStr(Numchar + 1, Answer2, vbCrLf, CompareMethod.Binary)
            If NumChar2 > 0 Then
                Answer = "WAYWOK"
            Else
                Answer = ""
            End If
        Else
            ' A reply that does not match gives an empty string rather than "WAYWKO".
            Answer = ""
        End If

        RxMessageOUT = ""
        cmdWAYWRemote = Answer
        Exit Function

err_CmdName:
        cmdWAYWRemote = Answer
        Exit Function
    End Function
#End Region

#Region "Class NaNoProtocol.IGP - Queries, set or delete the GPRS IP connection parameters."
    ''' <summary>
    ''' Reads the GPRS IP connection parameters over serial. strIsCrypted is appended to the command
    ''' unchanged and echoed into the result as CharUsedForComm &amp; "&lt;IGP" &amp; strIsCrypted
    ''' &amp; "," &amp; data.
    ''' </summary>
    Private Function cmdIGPOLD(ByVal strIsCrypted As String,
                                   Optional ByVal CallingFormName As String = "") As String
        '----------------------------------------------------------------
        Dim Answer As String

        Dim Numchar As Integer
        Dim NumChar2 As Integer
        Dim RxString As String
        Dim PreString As String


        On Error GoTo err_CmdName

        TxMessage = ""
        Answer = ""

        ' The read waits only for vbCrLf, not for "*!" & vbCrLf as the waypoint commands do.
        TxMessage = CharUsedForComm & "<IGP" & strIsCrypted

        Call WriteSerial(CallingFormName)

        'Wait RxMessage
        If ReadSerial(False, CallingFormName, 0, vbCrLf) = False Then
            Return (Answer)
        Else
            PreString = RxMessage
            ' Only replies that start with "IGP:" are parsed. Any other text gives an empty
            ' answer.
            If Mid(PreString, 1, 4) = "IGP:" Then
                'Begin from:
                Numchar = InStr(PreString, ":", CompareMethod.Binary)
                'Search "CrLf"
                NumChar2 = InStr(Numchar + 1, PreString, vbCrLf, CompareMethod.Binary)
                If NumChar2 > 0 Then

                    RxString = Mid(PreString, Numchar + 1)

                    ' The last five characters after the colon are dropped. For an 8-character
                    ' RxString, Mid(RxString, 1, 3) keeps three. With fewer than five characters
                    ' the length is negative, Mid raises an error, and the handler returns Answer.
                    RxString = Mid(RxString, 1, Len(RxString) - 5)


                    Answer = CharUsedForComm & "<IGP" & strIsCrypted & "," & Trim(RxString)

                Else
                    Answer = ""
                End If

            Else
                Answer = ""
            End If

            RxMessage = ""
            cmdIGPOLD = Answer
            Exit Function
        End If

err_CmdName:
        cmdIGPOLD = Answer
        Exit Function

    End Function
    ''' <summary>
    ''' Combines the cmdIGPOLD serial query with a "TCPIP" branch that uses the routing prefix, the
    ''' terminator "*!" and the receiver thread wait. Both branches parse the reply in the same way.
    ''' </summary>
    Private Function cmdIGP(ByVal strIsCrypted As String,
                                Optional ByVal CallingFormName As String = "",
                                Optional ByVal DeviceDestination As String = "",
                                Optional ByVal DeviceSource As String = "") As String
        '----------------------------------------------------------------
        Dim Answer As String

        Dim Numchar As Integer
        Dim NumChar2 As Integer
        Dim RxString As String
        Dim PreString As String

        Dim rxthread As Thread

        On Error GoTo err_CmdName


        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            Answer = ""

            ' strIsCrypted sits between "<IGP" and the "*!" terminator, just as in the serial
            ' form.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<IGP" & strIsCrypted & "*!"

            RxON = True
            Call WriteSerial(CallingFormName)

            rxthread = New System.Threading.Thread(AddressOf ricevi)

            rxthread.Start("*!" & vbCrLf)
            ' wait for the thread to assign the value

            Do While (RxON)
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, 0, vbCrLf) = False Then
                Return (Answer)
            Else

                PreString = RxMessage
                ' On TCP/IP the prefix, DeviceDestination and "IGP:" may appear anywhere in the
                ' reply, but the data still starts after the first colon in the whole reply.
                If InStr(PreString, "C*SNG" & DeviceDestination & "IGP:", CompareMethod.Binary) > 0 Then
                    'Begin from:
                    Numchar = InStr(PreString, ":", CompareMethod.Binary)
                    'Search "CrLf"
                    NumChar2 = InStr(Numchar + 1, PreString, vbCrLf, CompareMethod.Binary)
                    If NumChar2 > 0 Then

                        RxString = Mid(PreString, Numchar + 1)

                        ' The same five-character cut as the serial branch applies, with the same
                        ' error path when the data is shorter than five characters.
                        RxString = Mid(RxString, 1, Len(RxString) - 5)


                        Answer = CharUsedForComm & "<IGP" & strIsCrypted & "," & Trim(RxString)

                    Else
                        Answer = ""
                    End If

                Else
                    Answer = ""
                End If

                RxMessage = ""
                cmdIGP = Answer
                Exit Function
            End If


        Else

            ' This serial branch is identical to cmdIGPOLD.
            TxMessage = ""
            Answer = ""

            TxMessage = CharUsedForComm & "<IGP" & strIsCrypted

            Call WriteSerial(CallingFormName)

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, 0, vbCrLf) = False Then
                Return (Answer)
            Else
                PreString = RxMessage
                If Mid(PreString, 1, 4) = "IGP:" Then
                    'Begin from:
                    Numchar = InStr(PreString, ":", CompareMethod.Binary)
                    'Search "CrLf"
                    NumChar2 = InStr(Numchar + 1, PreString, vbCrLf, CompareMethod.Binary)
                    If NumChar2 > 0 Then

                        RxString = Mid(PreString, Numchar + 1)

                        RxString = Mid(RxString, 1, Len(RxString) - 5)


                        Answer = CharUsedForComm & "<IGP" & strIsCrypted & "," & Trim(RxString)

                    Else
                        Answer = ""
                    End If

                Else
                    Answer = ""
                End If

                RxMessage = ""
                cmdIGP = Answer
                Exit Function
            End If
        End If


err_CmdName:
        cmdIGP = Answer
        Exit Function

    End Function
    ''' <summary>
    ''' Writes the GPRS IP parameters over serial. It first asks cmdVER for the device version to
    ''' decide the port field width. It then pads Name, User, Pwd and Port to fixed lengths,
    ''' encrypts them through Cripto when strIsCrypted is "C", and reports "IGPWOK" or "IGPWKO".
    ''' </summary>
    Private Function cmdIGPWOLD(ByVal strIsCrypted As String,
                            ByVal strDest As String,
                            ByVal Name As String,
                            ByVal User As String,
                            ByVal Pwd As String,
                            ByVal Port As String,
                            Optional ByVal CallingFormName As String = "",
                            Optional ByVal ShowMsgErr As Boolean = True) As String
        '----------------------------------------------------------------
        Dim Answer As String
        Dim Answer2 As String

        Dim strINI As String
        Dim ind As Long
        Dim StrTEMP As String

        Dim IsOK As Boolean

        Dim Ver As String

        Dim Px As Integer
        Dim Pxtemp1 As Integer
        Dim Pxtemp2 As Integer

        Dim Rev As String

        On Error GoTo err_CmdName

        strINI = ""
        IsOK = False
        StrTEMP = ""
        Ver = ""
        Rev = "0"

        ' The version reply controls the port field width. An empty reply skips the whole write
        ' and falls through to the final Return.
        Ver = cmdVER(CallingFormName, True, "", "")

        If Ver <> "" Then

            ' The text between the second "." and " ->" is taken as a number with any dots
            ' removed. For "x.y.101 ->" the dots are at 2 and 4, " ->" is at 8, Mid gives "101",
            ' and 101 > 100 sets Rev to "2".
            Px = InStr(Ver, ".", CompareMethod.Binary)
            If Px > 0 Then
                Pxtemp1 = InStr(Px + 1, Ver, ".", CompareMethod.Binary)
                If Pxtemp1 > 0 Then

                    ' If " ->" is missing, Pxtemp2 is 0, the Mid length is negative, and the
                    ' resulting error goes to the handler.
                    Pxtemp2 = InStr(Pxtemp1 + 1, Ver, " ->", CompareMethod.Binary)

                    Ver = Mid(Ver, Pxtemp1 + 1, (Pxtemp2) - (Pxtemp1 + 1))

                    Ver = Replace(Ver, ".", "", , -1, CompareMethod.Binary)

                    ' CInt raises an error for a non-numeric segment. That also ends in the
                    ' handler, and nothing is sent.
                    If CInt(Ver) > 100 Then
                        Rev = "2"
                    End If

                Else

                    ' A version with only one dot is rejected before anything is written. A
                    ' version with no dot at all keeps Rev "0" and carries on.
                    Return "IGPWKO"

                End If
            End If


            ' Port is cut at its first null character. A leading null, or any value that is not
            ' numeric, becomes "0".
            Px = InStr(Port, vbNullChar, CompareMethod.Binary)
            If Px > 1 Then
                Port = Mid(Port, 1, Px - 1)
            ElseIf Px = 1 Then
                Port = "0"
            End If
            If IsNumeric(Port) = False Then
                Port = "0"
            End If

            ' With Rev "0", a port longer than three characters is rejected. The message box
            ' appears only when both ShowMsgErr and boolShowError are True.
            If CDbl(Rev) = 0 And Len(Port) > 3 Then
                If ShowMsgErr = True Then
                    If boolShowError = True Then
                        MsgBox("Invalid value! [0 - 999]", MsgBoxStyle.Critical, Nothing)
                    End If
                End If
                Return "IGPWKO"
            End If


            ' This 500-character Chr(&HFF) filler lets Left bring each short value up to its fixed
            ' field length, as long as that length does not exceed the filler.
            For ind = 1 To 500
                strINI = strINI & Chr(&HFF)
            Next ind


            ' Each field is terminated with vbNullChar before the filler, so the device sees the
            ' value's end before the padding bytes.
            Name = Left(Name & vbNullChar & strINI, MaxLenGPRSNames)
            User = Left(User & vbNullChar & strINI, MaxLenGPRSUsrPwds)
            Pwd = Left(Pwd & vbNullChar & strINI, MaxLenGPRSUsrPwds)
            ' The port field length combines MaxLenGPRSPort with Rev, so it depends on the version
            ' check above.
            Port = Left(Port & vbNullChar & strINI, MaxLenGPRSPort + Rev)

            ' Encryption is applied to each field after padding, so the fill bytes are encrypted
            ' too. The fields are still sent in the order Name, User, Pwd, Port.
            If strIsCrypted = "C" Then
                Name = Cripto("RenleRen", Name, CallingFormName, False, 0, 200, "", "")
                User = Cripto("RenleRen", User, CallingFormName, False, 0, 200, "", "")
                Pwd = Cripto("RenleRen", Pwd, CallingFormName, False, 0, 200, "", "")
                Port = Cripto("RenleRen", Port, CallingFormName, False, 0, 200, "", "")
            End If


            TxMessage = ""
            Answer = ""

            ' strDest is placed between the crypt flag and the padded fields without any padding
            ' of its own.
            TxMessage = CharUsedForComm & ">IGP" & strIsCrypted & strDest & _
                        Name & User & Pwd & Port

            StrTEMP = "*!" & vbCrLf


            Call WriteSerial(CallingFormName)

            'Wait RxMessage
            If ReadSerial(False, CallingFormName, TAGSIZE, StrTEMP) = False Then
                Return (Answer)
            Else
                ' Only the "IGP:>*!" & vbCrLf acknowledgement anywhere in the reply counts as
                ' success. Any other reply gives "IGPWKO".
                Answer2 = RxMessage

                IsOK = False
                If InStr(Answer2, "IGP:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then

                    Answer = "IGPWOK"

                Else

                    Answer = "IGPWKO"

                End If

                RxMessage = ""
                cmdIGPWOLD = Answer
                Exit Function
            End If


        End If

' Reached through On Error or by falling through when cmdVER returned nothing. Answer holds
' whatever was assigned before that point.
err_CmdName:
        Return (Answer)
    End Function
#End Region

End Class
