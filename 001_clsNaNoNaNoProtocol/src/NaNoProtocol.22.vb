' Manages the device link for this class. It opens and closes a local serial connection, marks or
' opens a TCP/IP connection, keeps the link alive, reads the device's serial number and firmware,
' and decodes device strings through eight substitution tables. The connect, disconnect and query
' methods return early while the shared Busy flag is set, and most of those that send commands
' raise it during their exchange, so only one command runs at a time. CommType records the active
' link ("LOCAL" or "TCPIP") and decides how later queries are routed, so a connect call has to
' succeed before the query methods are used. Outgoing text goes through TxMessage, and TCP replies
' are read back from RxMessage.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Threading
Imports System.Text.ASCIIEncoding
Imports System.Net.Sockets
Imports System.Text

Partial Public Class NaNoProtocol

#Region "Variables - Properties - Declarations"

    'Settaggi PARAMETERS

#End Region

    ''' <summary>
    ''' Turns an encoded string back into plain text. Offset and Period come from Offst and Prd when
    ''' DefParameters is True; otherwise they come from the device's "GD," reply, fetched over the
    ''' route named by CallingFormName. Each character that is not passed through is looked up in
    ''' the tables matr0 to matr7, tried in that order. The first table whose shifted position holds
    ''' that character code gives the output character.
    ''' </summary>
    Private Function Decripto(ByVal Device As String, ByVal strToDecrypt As String, Optional ByVal CallingFormName As String = "", Optional ByVal DefParameters As Boolean = False, Optional ByVal Offst As Integer = 0, Optional ByVal Prd As Integer = 200, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim BuiltIn As Integer
        Dim i, d, n, j As Integer
        Dim x() As Integer = Nothing
        Dim Offset, Period As String
        Dim orig, StringaDelSetup As String

        orig = ""
        ' Presetting the result makes every early Exit Function return the input string untouched.
        Decripto = strToDecrypt
        StringaDelSetup = ""
        Offset = ""
        Period = ""

        ' Offset and Period are Strings, so the integers assigned here become decimal text and are
        ' turned back into numbers with CInt in the lookup below.
        If DefParameters Then
            'se DefParameters passati per parametro li uso
            Offset = Offst
            Period = Prd
        Else
            ' Busy is raised for the setup query and cleared on both outcomes below.
            Busy = True
            Dim tmp As String
            ' The last six characters of cnstMatr_2 are the query argument on every route.
            tmp = Strings.Right(cnstMatr_2, 6)

            ' Picks the route for the setup query. With "IN", or any name not listed here, nothing
            ' is sent, StringaDelSetup stays "" and the function returns the input unchanged.
            If CallingFormName = "" Or CallingFormName = "LOCAL" Then
                StringaDelSetup = cmdGD("H", tmp, "000003", "", "", "")
            ElseIf CallingFormName = "OUT" Then
                StringaDelSetup = cmdGDRemote("H", tmp, "000003", False, "OUT")
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "TCPIP" Then
                StringaDelSetup = cmdGD("H", tmp, "000003", "TCPIP", DeviceDestination, DeviceSource)
            End If

            ' Reply layout used here: "GD," then two skipped characters, then two hex digits for
            ' Offset (characters 6–7) and two for Period (characters 8–9). For example,
            ' "GD,xx1A05" gives Offset 26 and Period 5.
            If Strings.Mid(StringaDelSetup, 1, 3) = "GD," Then
                Offset = CInt("&H" & Strings.Mid(StringaDelSetup, 6, 2))
                Period = CInt("&H" & Strings.Mid(StringaDelSetup, 8, 2))
            Else
                Busy = False
                Exit Function
            End If
            Busy = False
        End If

        orig = ""
        ' i is zero-based while Mid is one-based, hence i + 1. i also shifts the table position,
        ' so the same plain character encodes differently at each position.
        For i = 0 To (Len(strToDecrypt) - 1)
            BuiltIn = 0
            ' Codes 36 ($), 64 (@), 0 and 13 (carriage return) are copied through as they are,
            ' without a table lookup.
            If Asc(Mid(strToDecrypt, i + 1, 1)) = 36 Or Asc(Mid(strToDecrypt, i + 1, 1)) = 64 Or Asc(Mid(strToDecrypt, i + 1, 1)) = 0 Or Asc(Mid(strToDecrypt, i + 1, 1)) = 13 Then
                'tolgo variabiltà inserita nel flusso, o 00h, 0Dh, $ e @
                orig = orig & Strings.Mid(strToDecrypt, i + 1, 1)
            Else
                ' Each pass copies one table into x, so the lookup below is shared by all eight
                ' tables, and the first table that matches wins.
                For d = 0 To 7 'per tenere conto delle differenze
                    If d = 0 Then
                        ReDim x(UBound(matr0))
                        For n = 0 To UBound(x)
                            x(n) = matr0(n)
                        Next
                    ElseIf d = 1 Then
                        ReDim x(UBound(matr1))
                        For n = 0 To UBound(x)
                            x(n) = matr1(n)
                        Next
                    ElseIf d = 2 Then
                        ReDim x(UBound(matr2))
                        For n = 0 To UBound(x)
                            x(n) = matr2(n)
                        Next
                    ElseIf d = 3 Then
                        ReDim x(UBound(matr3))
                        For n = 0 To UBound(x)
                            x(n) = matr3(n)
                        Next
                    ElseIf d = 4 Then
                        ReDim x(UBound(matr4))
                        For n = 0 To UBound(x)
                            x(n) = matr4(n)
                        Next
                    ElseIf d = 5 Then
                        ReDim x(UBound(matr5))
                        For n = 0 To UBound(x)
                            x(n) = matr5(n)
                        Next
                    ElseIf d = 6 Then
                        ReDim x(UBound(matr6))
                        For n = 0 To UBound(x)
                            x(n) = matr6(n)
                        Next
                    ElseIf d = 7 Then
                        ReDim x(UBound(matr7))
                        For n = 0 To UBound(x)
                            x(n) = matr7(n)
                        Next
                    End If

                    ' matrParameter holds a low and a high character code per table, at entries 2d
                    ' and 2d+1. The index is (Offset + i*Period + j - low) Mod (high - low).
                    ' Example: Offset 26, Period 5, i 2, low 32, high 126 and j 65 give (26 + 10 +
                    ' 33) Mod 94 = 69. So if x(69) equals the encoded code, the output is "A".
                    For j = matrParameter(2 * d) To matrParameter(2 * d + 1)
                        'uso i parametri settati da SETUP
                        If x((CInt(Offset) + (i * CInt(Period)) + j - matrParameter(2 * d)) Mod (matrParameter(2 * d + 1) - matrParameter(2 * d))) = Asc(Mid(strToDecrypt, i + 1, 1)) Then
                            'individuato quale alfabeto era stato usato
                            orig = orig & Chr(j)
                            BuiltIn = 1
                            Exit For
                        End If
                    Next

                    ' If no table matches, BuiltIn stays 0 and the character is left out of the
                    ' result instead of being copied.
                    If BuiltIn = 1 Then Exit For
                Next
            End If
        Next

        Decripto = orig 'stringa decriptata
    End Function

#Region "Serial Connection"

    ''' <summary>
    ''' Opens LocalSerialPort and identifies the device, returning True only when the serial number,
    ''' firmware and device type were all read. It refuses while Busy, while TCP is connected or
    ''' while IN is open. It also refuses while Local or OUT is open, unless COM streaming is on, in
    ''' which case those ports are closed. Any failed check after the port opens ends in a
    ''' disconnect loop and False.
    ''' </summary>
    Private Function privSerialConnect() As Boolean
        Dim response As String
        Dim tempo As DateTime
        Dim tmpVerStr As String
        Dim PosizionePuntoFw As Integer
        Dim isConn As Boolean

        'execute actual connection
        response = ""
        PosizionePuntoFw = 0
        tmpVerStr = ""
        privSerialConnect = False

        If Busy Then
            Exit Function
        Else
            'CHECK IF COM IS OPEN
            If TCPIPClient.Connected Then
                Exit Function
            End If
            If LocalSerialPort.IsOpen Then
                ' With streaming on, an already open local port is closed and reopened with the
                ' settings below instead of being refused.
                If _boolUseCOMStreaming Then
                    LocalSerialPort.Close()
                Else
                    Exit Function
                End If
            End If
            If INSerialPort.IsOpen Then
                Exit Function
            End If
            If OUTSerialPort.IsOpen Then
                If _boolUseCOMStreaming = True Then
                    OUTSerialPort.Close()
                Else
                    Exit Function
                End If
            End If


            'OPEN CONNECTION
            If Len(Trim(LocalSerialCOMPort)) = 0 Then
                ' An empty or blank COM name leaves the result False before anything is opened.
                Exit Function
            End If

            Try
                ' Fixed line settings: 115200 baud, 8 data bits, no parity, one stop bit, no
                ' handshake, and DTR and RTS off.
                With LocalSerialPort
                    'SETTING AND OPENING LOCAL SERIAL PORT
                    .PortName = LocalSerialCOMPort 'set COM
                    .BaudRate = 115200 'set BaudRate
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                LocalSerialPort.Open()
                LocalCOMUsed = LocalSerialPort.PortName

                'attempts at connecting and then checking if connection occurred
                TxMessage = CharUsedForComm
                ' Wake-up sequence: CharUsedForComm, a one-second pause, then the single
                ' characters "C", "O" and "M", each sent through WriteSerialAskConn.
                WriteSerialAskConn("")

                ' Busy wait of about one second, with DoEvents keeping the UI responsive
                ' meanwhile.
                tempo = DateAdd(DateInterval.Second, 1, Now())
                Do While Now < tempo
                    Application.DoEvents()
                Loop

                TxMessage = ""
                TxMessage = "C"
                WriteSerialAskConn("")

                TxMessage = ""
                TxMessage = "O"
                WriteSerialAskConn("")

                TxMessage = ""
                TxMessage = "M"
                WriteSerialAskConn("")

                Busy = True
                TxMessage = ""
                ' Busy is raised around each device command and dropped right after it, so the
                ' failure paths below find it already cleared.
                isConn = TestIsConnWT("", "SERIALE")
                Busy = False
                If isConn Then
                    tempo = Now()
                    Do
                        Application.DoEvents()
                    Loop Until DateDiff(DateInterval.Second, tempo, Now()) >= 1

                    Busy = True
                    response = cmdMTL("", "", "")
                    Busy = False
                    If Strings.Mid(response, 1, 3) = "MTL" Then
                        ' Only serial numbers beginning "NN" or "NG" are accepted. privDeviceSN
                        ' keeps seven characters starting at the fifth, so "MTL,NG12345xyz" gives
                        ' "NG12345".
                        If Strings.Mid(response, 5, 2) = "NN" Or Strings.Mid(response, 5, 2) = "NG" Then
                            privDeviceSN = Mid(response, 5, 7)
                            Application.DoEvents()

                            'aspetta il comando del device
                            Busy = True
                            TxMessage = ""
                            response = cmdVER("", True, "", "")
                            Busy = False
                            If Strings.Mid(response, 1, 3) = "VER" Then
                                tmpVerStr = Strings.Mid(response, 5)
                                ' Firmware is the text after "VER," up to " ->". Example:
                                ' "VER,1.2.3 -> x" gives tmpVerStr "1.2.3 -> x", InStr 6 and
                                ' privDeviceFw "1.2.3"; without the marker the whole text is kept.
                                PosizionePuntoFw = InStr(tmpVerStr, " ->")
                                If PosizionePuntoFw > 0 Then
                                    privDeviceFw = Mid(tmpVerStr, 1, PosizionePuntoFw - 1)
                                Else
                                    privDeviceFw = tmpVerStr
                                End If
                                ' NN devices take "NN" as their type. Other devices are asked with
                                ' SET_WT, and the type is the reply from its eighth character on,
                                ' so "SET_WT,ABC" gives "ABC". A reply without that prefix jumps
                                ' to the closing path.
                                If privDeviceSN.Contains("NN") Then
                                    privDeviceType = "NN"
                                Else
                                    Busy = True
                                    TxMessage = ""
                                    response = cmdSET_WT("", "", "")
                                    Busy = False
                                    If Strings.Mid(response, 1, 6) = "SET_WT" Then
                                        privDeviceType = Strings.Mid(response, 8)
                                    Else
                                        GoTo END_ROUTINE
                                    End If
                                End If
                                ' Success marks the link as LOCAL and starts TimerCOMIsOpenWT with
                                ' a ten-second interval.
                                privSerialConnect = True
                                CommType = "LOCAL"
                                TimerCOMIsOpenWT.Interval = 10000
                                TimerCOMIsOpenWT.Enabled = True
                                Exit Function
                            End If
                        End If
                    End If
                End If
' Reached on every failed check after the port opened. SerialDisconnect is retried, with DoEvents
' between tries, until it reports True, and then the link type is cleared.
END_ROUTINE:
                'CLOSING
                Do
                    Application.DoEvents()
                Loop Until SerialDisconnect

                privSerialConnect = False
                CommType = ""

            Catch myException As Exception
                ' Busy is cleared before the disconnect loop; privSerialDisconnect, for one,
                ' returns False while it is set. The exception text is shown only when
                ' boolShowError is on.
                Busy = False
                Do
                    Application.DoEvents()
                Loop Until SerialDisconnect

                privSerialConnect = False
                If boolShowError Then
                    MsgBox(myException.Message)
                End If
                Exit Function
            End Try

        End If
    End Function

    ''' <summary>
    ''' Sends CharUsedForComm &amp; "=XT", reads one reply, clears the cached serial number, type
    ''' and firmware, and closes the local port. It returns False while Busy, and on any runtime
    ''' error it shows the error number and text and returns False.
    ''' </summary>
    Private Function privSerialDisconnect() As Boolean
        On Error GoTo EndRoutine
        privSerialDisconnect = False

        If Busy Then Exit Function

        ' The timer started by the connect methods is stopped before the port is touched.
        TimerCOMIsOpenWT.Enabled = False

        TxMessage = CharUsedForComm & "=XT"
        WriteSerial("")

        ' The read result only decides whether messages are pumped; the disconnect goes on either
        ' way.
        If ReadSerial(False, "", 0, "Save") Then Application.DoEvents()

        privDeviceSN = ""
        privDeviceType = ""
        privDeviceFw = ""

        If LocalSerialPort.IsOpen Then LocalSerialPort.Close()

        LocalCOMUsed = ""
        CommType = ""

        privSerialDisconnect = True
        Exit Function

EndRoutine:
        MsgBox(Err.Number & " - " & Err.Description)

    End Function

#End Region

#Region "TCP/IP"

    ''' <summary>
    ''' Opens a real TCP connection to NetworkRemoteHost and NetworkRemotePort, starts the receiving
    ''' threads, sends a frame built from DeviceSource and fills listaDevice from the reply. It
    ''' refuses while Busy or while any link is already open. On success CommType becomes "TCPIP"
    ''' with InternalCommP2P True. A failed reply or any exception ends in repeated
    ''' privNetworkDisconnectOLD calls and False.
    ''' </summary>
    Private Function privNetworkConnectOLD(Optional ByVal DeviceSource As String = "") As Boolean
        Dim myVal As String
        Dim risp As Boolean

        Dim handleTCPIPThread As System.Threading.Thread
        Dim handlethreadriceviConfiguratore As System.Threading.Thread

        myVal = ""
        privNetworkConnectOLD = False
        If Busy Then Exit Function

        ' An exception raised during these checks is swallowed, and the connect goes on.
        Try
            'aggiunto 17-03-2011
            If TCPIPClient.Connected Then
                Exit Function
            ElseIf LocalSerialPort.IsOpen Then
                Exit Function
            ElseIf INSerialPort.IsOpen Then
                Exit Function
            ElseIf OUTSerialPort.IsOpen Then
                Exit Function
            End If
        Catch
            Application.DoEvents()
        End Try

        ' Host and port must both be non-blank; otherwise the result is False and nothing is
        ' opened.
        If Len(Trim(NetworkRemoteHost)) = 0 Or Len(Trim(NetworkRemotePort)) = 0 Then
            Exit Function
        End If

        Try
            ' The cached identity is cleared before connecting, so a failed attempt leaves it
            ' empty.
            privDeviceSN = ""
            privDeviceType = ""
            privDeviceFw = ""

            ' Connection 
            Dim cli_Temp As New TcpClient
            cli_Temp.Connect(NetworkRemoteHost, NetworkRemotePort)
            TCPIPClient = cli_Temp

            If TCPIPClient.Connected = True Then
                TCPIPClientUsed = NetworkRemoteHost
                TCPIPNetStr = TCPIPClient.GetStream
                IsNetOn = True

                ' riceviSempre is started on its own thread once the stream has been taken from
                ' the client.
                handleTCPIPThread = New System.Threading.Thread(AddressOf riceviSempre)
                handleTCPIPThread.Start()

                Dim strTxMsg As String
                strTxMsg = ""
                ' The frame is the first seven characters of DeviceSource, then a fixed body, then
                ' a checksum from calcolachecksum over both. A DeviceSource shorter than seven
                ' characters throws here, and the outer Catch turns that into a disconnect and
                ' False.
                strTxMsg = DeviceSource.Substring(0, 7) & "AA00010+391234567891234567?DDDDDDDD"
                strTxMsg = strTxMsg & calcolachecksum(strTxMsg)

                Busy = True
                TxMessage = strTxMsg
                RxON = True
                WriteSerial("TCPIP")

                handlethreadriceviConfiguratore = New System.Threading.Thread(AddressOf riceviConfiguratore)
                ' riceviConfiguratore is given the terminator "*!" & vbCrLf. The loop below then
                ' waits in 200 ms steps, pumping messages, until RxON is False again.
                handlethreadriceviConfiguratore.Start("*!" & vbCrLf)
                Do While RxON 'aspetto il balzo di thread
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                Loop
                risp = ReadSerial(False, "TCPIP", 0, "*!" & vbCrLf)
                If risp = False Then GoTo END_ROUTINE
                If RxMessage = "" Then
                    risp = False
                    GoTo END_ROUTINE
                End If
                risp = True
                Try
                    ' The device list is the reply from its seventh character on, with the
                    ' terminator removed. For example, "xxxxxxA;B*!" & vbCrLf gives "A;B", and a
                    ' reply of six characters or fewer gives "".
                    If RxMessage.Length > 6 Then
                        listaDevice = RxMessage.Substring(6)
                        listaDevice = listaDevice.Replace("*!" & vbCrLf, "")
                    Else
                        listaDevice = ""
                    End If
                Catch ex As Exception
                    risp = False
                End Try
END_ROUTINE:
                Busy = False

                ' Success starts TimerCOMIsOpenWT at thirty seconds, rather than the ten used on
                ' the serial link.
                If risp Then
                    privNetworkConnectOLD = True
                    CommType = "TCPIP"
                    InternalCommP2P = True

                    TimerCOMIsOpenWT.Interval = 30000
                    TimerCOMIsOpenWT.Enabled = True

                    Exit Function
                End If

                Do
                    Application.DoEvents()
                Loop Until privNetworkDisconnectOLD()
                privNetworkConnectOLD = False
                Exit Function
            End If

            ' Reached only when Connected is False after Connect; the function then returns False
            ' without disconnecting.
            Application.DoEvents()

        Catch myException As Exception
            Busy = False
            Do
                Application.DoEvents()
            Loop Until privNetworkDisconnectOLD()
            privNetworkConnectOLD = False
            If boolShowError Then
                MsgBox(myException.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Opens no socket. When no serial port is open and Busy is clear, it only sets IsNetOn,
    ''' CommType "TCPIP" and InternalCommP2P False, and returns True. Unlike privNetworkConnectOLD,
    ''' it does not check TCPIPClient.
    ''' </summary>
    Private Function privNetworkConnect() As Boolean
        privNetworkConnect = False
        If Busy Then Exit Function

        If LocalSerialPort.IsOpen Then
            Exit Function
        ElseIf INSerialPort.IsOpen Then
            Exit Function
        ElseIf OUTSerialPort.IsOpen Then
            Exit Function
        Else
            Try
                IsNetOn = True
                privNetworkConnect = True
                CommType = "TCPIP"
                InternalCommP2P = False 'griglia o iop
            Catch ex As Exception
                privNetworkConnect = False
                If boolShowError Then
                    MsgBox(ex.Message)
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Closes the stream and the client only when a stream exists. It then clears the network flags
    ''' and the cached identity and disables TimerCOMIsOpenWT and TimerGetDataTCPIP. It returns
    ''' False while Busy or on an exception.
    ''' </summary>
    Private Function privNetworkDisconnectOLD() As Boolean
        'chiude connessione
        privNetworkDisconnectOLD = False
        Try
            If Busy Then
                Exit Function
            End If
            privDeviceSN = ""
            privDeviceType = ""
            privDeviceFw = ""

            TimerCOMIsOpenWT.Enabled = False 'aggiunto x stop TestIsConn

            If TCPIPNetStr IsNot Nothing Then
                TCPIPNetStr.Close()
                TCPIPClient.Close()
            End If
            IsNetOn = False
            CommType = ""
            InternalCommP2P = False
            TCPIPClientUsed = ""

            TimerGetDataTCPIP.Enabled = False
            privNetworkDisconnectOLD = True
        Catch ex As Exception
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Clears the same flags and timers as privNetworkDisconnectOLD, but closes no stream or client
    ''' and leaves the cached identity as it is.
    ''' </summary>
    Private Function privNetworkDisconnect() As Boolean
        'chiude connessione
        privNetworkDisconnect = False
        Try
            If Busy Then Exit Function

            TimerCOMIsOpenWT.Enabled = False

            IsNetOn = False
            CommType = ""
            InternalCommP2P = False
            TCPIPClientUsed = ""

            TimerGetDataTCPIP.Enabled = False
            privNetworkDisconnect = True
        Catch ex As Exception
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reports only the IsNetOn flag, without touching the socket.
    ''' </summary>
    Private Function privIsTCPIPConnected() As Boolean
        privIsTCPIPConnected = IsNetOn
    End Function

    ''' <summary>
    ''' A socket with no pending data that still polls as readable has been closed by the peer, so
    ''' that case returns False; otherwise IsNetOn is reported. Any exception also gives False.
    ''' </summary>
    Private Function privIsTCPIPConnectedOLD() As Boolean
        Try
            If TCPIPClient.Available = 0 Then
                If TCPIPClient.Client.Poll(0, SelectMode.SelectRead) Then
                    privIsTCPIPConnectedOLD = False
                    Exit Function
                End If
            End If
            privIsTCPIPConnectedOLD = IsNetOn
        Catch
            privIsTCPIPConnectedOLD = False
            Exit Function
        End Try
    End Function

#End Region

    Private Function privIsBusy() As Boolean
        privIsBusy = Busy
        Exit Function
    End Function

    Private Function privIsMakingDump() As Boolean
        privIsMakingDump = DumpIsON
    End Function

    ''' <summary>
    ''' Only requests the stop through StopDump, and returns True whether or not a dump was running.
    ''' </summary>
    Private Function privStopTheDump() As Boolean
        privStopTheDump = False
        If DumpIsON Then StopDump = True
        privStopTheDump = True
    End Function

    Private Function privIsTxON() As Boolean
        privIsTxON = TxON
    End Function

    Private Function privIsRxON() As Boolean
        privIsRxON = RxON
    End Function

    ''' <summary>
    ''' Sends "L" over TCP/IP and rebuilds listaDevice from the reply, which is read up to "*!"
    ''' &amp; vbCrLf. The return type is String, so the Boolean results become the text "True" or
    ''' "False". "False" is returned while Busy, when CommType is not "TCPIP", on a failed read or
    ''' on an exception.
    ''' </summary>
    Private Function privTCPIPUpdateDeviceList(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim response As String
        response = ""
        privTCPIPUpdateDeviceList = False
        Try
            Dim handlethreadriceviConfiguratore As System.Threading.Thread
            If Busy Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                TxMessage = "L"
                RxON = True
                WriteSerial("TCPIP")

                handlethreadriceviConfiguratore = New System.Threading.Thread(AddressOf riceviConfiguratore)
                handlethreadriceviConfiguratore.Start("*!" & vbCrLf)
                Do While RxON 'aspetto il balzo di thread
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                Loop

                If Not ReadSerial(False, "TCPIP", 0, "*!" & vbCrLf) Then
                    Busy = False
                    Exit Function
                End If

                ' Same trimming as in the connect: keep from the seventh character on and remove
                ' the terminator.
                If RxMessage.Length > 6 Then
                    listaDevice = RxMessage.Substring(6)
                    listaDevice = listaDevice.Replace("*!" & vbCrLf, "")
                Else
                    listaDevice = ""
                End If
                privTCPIPUpdateDeviceList = True
            Else
                Application.DoEvents()
            End If
            Busy = False
        Catch myException As Exception
            Busy = False
            If boolShowError Then
                MsgBox(myException.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Sends a keep-alive on each open link. While Busy, it only sends "X0000d" through
    ''' WriteGPRSAlive when TCP is connected, then returns False. Otherwise the local, OUT and IN
    ''' ports, in that order and when open, each get CharUsedForComm &amp; "=ZZ" followed by a
    ''' ReadSerial call with "In comm". The first failed read clears Busy and returns False. TCP
    ''' gets "X0000d" with no reply read.
    ''' </summary>
    Private Function privKeepConnection() As Boolean
        privKeepConnection = False
        Try
            If Busy Then
                If TCPIPClient.Connected Then
                    TxMessageGPRSAlive = "X0000d"
                    WriteGPRSAlive()
                End If
                Exit Function
            End If
            Busy = True

            'attempts at connecting and then checking if connection occurred
            If LocalSerialPort.IsOpen Then
                TxMessage = CharUsedForComm & "=ZZ"
                WriteSerial2("")
                If Not ReadSerial(True, "", 0, "In comm") Then Busy = False : Exit Function
                Application.DoEvents()
            End If

            'utilizzato solo nel caso di balzo pure sulla COM
            If OUTSerialPort.IsOpen Then
                TxMessage = CharUsedForComm & "=ZZ"
                WriteSerial2("OUT")
                If Not ReadSerial(True, "OUT", 0, "In comm") Then Busy = False : Exit Function
                Application.DoEvents()
            End If


            If INSerialPort.IsOpen Then
                TxMessage = CharUsedForComm & "=ZZ"
                WriteSerial2("IN")
                If Not ReadSerial(True, "IN", 0, "In comm") Then Busy = False : Exit Function
                Application.DoEvents()
            End If

            If TCPIPClient.Connected Then
                TxMessage = "X0000d"
                WriteSerial2("TCPIP")
            End If

            privKeepConnection = True

            Busy = False
        Catch myException As Exception
            Busy = False
            If boolShowError Then
                MsgBox(myException.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Only the TCPIP path stores the firmware in privDeviceFw, in its full form; the other path
    ''' returns it without storing. Returns "" when Busy or on error and "ERROR" on an unexpected reply.
    ''' </summary>
    Private Function privGetFw(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim response As String
        response = ""
        privGetFw = ""
        Try
            If Busy Then Exit Function
            Busy = True

            'aspetta il comando del device
            If CommType = "TCPIP" Then
                response = cmdVER(CommType, False, DeviceDestination, DeviceSource)

                If Strings.Mid(response, 1, 3) = "VER" Then
                    privGetFw = Strings.Mid(response, 5)
                    ' The cache keeps the full form, as the serial connect does: the text before " ->".
                    response = Strings.Mid(cmdVER(CommType, True, DeviceDestination, DeviceSource), 5) & " ->"
                    ' Appending " ->" just above makes InStr at least 1, so Left never gets a
                    ' negative length. For example, "2.1 -> b" becomes "2.1 -> b ->" and yields
                    ' "2.1".
                    privDeviceFw = Strings.Left(response, InStr(response, " ->") - 1)
                Else
                    privGetFw = "ERROR"
                End If
            Else
                'Attenzione qui il device è il cluster 
                response = cmdVER(CommType, False, "", "")

                If Strings.Mid(response, 1, 3) = "VER" Then
                    privGetFw = Strings.Mid(response, 5)
                Else
                    privGetFw = "ERROR"
                End If
            End If

            Busy = False

        Catch myException As Exception
            Busy = False
            If boolShowError Then
                MsgBox(myException.Message)
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads the serial number with MTL and returns the text after "MTL,", so "MTL,NN12345" gives
    ''' "NN12345". Unlike the serial connect, it keeps the whole remainder and stores nothing in
    ''' privDeviceSN. It returns "" while Busy or on an exception, and "ERROR" on any other reply.
    ''' </summary>
    Private Function privGetSerialNo(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim response As String
        response = ""
        privGetSerialNo = ""
        Try
            If Busy Then Exit Function
            Busy = True

            'aspetta il comando del device
            If CommType = "TCPIP" Then
                response = cmdMTL(CommType, DeviceDestination, DeviceSource)
                If Strings.Mid(response, 1, 3) = "MTL" Then
                    privGetSerialNo = Strings.Mid(response, 5)
                Else
                    privGetSerialNo = "ERROR"
                End If
            Else
                'Attenzione qui il device è il cluster
                response = cmdMTL(CommType, "", "")
                If Strings.Mid(response, 1, 3) = "MTL" Then
                    privGetSerialNo = Strings.Mid(response, 5)
                Else
                    privGetSerialNo = "ERROR"
                End If
            End If

            Busy = False
        Catch myException As Exception
            Busy = False
            If boolShowError Then
                MsgBox(myException.Message)
            End If
            Exit Function
        End Try
    End Function

End Class
