' Carries text between the protocol object and its three serial ports and its TCP stream. The
' three DataReceived handlers and the TCP tick methods append incoming text to the shared
' RxMessage buffer. The write methods open and configure the chosen port on demand, clear
' RxMessage and send TxMessage. ReadSerial and ReadSerialForStart then poll RxMessage until a
' timeout passes or an expected substring appears. A caller therefore sets TxMessage, calls a
' write method, calls a read method with the same channel name, and reads the reply from
' RxMessage. When _boolUseCOMStreaming is set, received chunks and the text WriteSerial and
' WriteSerial2 send are also logged to _lstCOMStreaming with their direction.
Imports System.Windows.Forms
Imports System.IO
Imports System.IO.Ports

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol
#Region "--- Socket"

    '--- Rx Message time OUT

    '--- clsSerialCOMStreaming fields

    '--- Alive TCPIP Message
    '--- variabile Timer legge letture aggiuntive
    '--- Connection Status
    '--- Ethernet TCP/IP field
#End Region
#Region "--- Events"
    ''' <summary>
    ''' Guards RxMessage so a chunk appended by a DataReceived handler, which SerialPort raises on
    ''' its own thread, cannot interleave with the clear done in WriteSerial and WriteSerial2 on the
    ''' caller's thread.
    ''' </summary>
    Private ReadOnly _RxMessageLock As New Object()

    ''' <summary>
    ''' Handles data arriving on the local serial port; OUTSerialPort_DataReceived and
    ''' INSerialPort_DataReceived follow the same steps for their own ports.
    ''' </summary>
    Private Sub LocalSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles LocalSerialPort.DataReceived
        Try
            ' RxON stays True only while a chunk is being read and stored, so other code can see
            ' that a receive is under way.
            RxON = True
            ' ReadExisting returns whatever characters are buffered at this moment, decoded with
            ' the port's Encoding, so one reply can arrive over several events and must be
            ' appended rather than assigned.
            Dim strNow As String = LocalSerialPort.ReadExisting()
            SyncLock _RxMessageLock
                ' Appending keeps earlier chunks, so "OK" followed by a later "\r\n" leaves
                ' "OK\r\n" in the buffer for the read loops to match.
                RxMessage &= strNow
            End SyncLock
            If _boolUseCOMStreaming Then
                ' Each raw chunk is logged as Rx exactly as received, so the log shows how the
                ' reply was split across events.
                _lstCOMStreaming.AddValue(strNow, clsSerialCOMStreamingSingleValue.eVerso.Rx)
            End If
            RxON = False
        Catch ex As Exception
            ' Clears the flag on failure too, so an exception from the read or the log cannot
            ' leave RxON stuck at True.
            RxON = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Receive handler for the external receiver's port; RxMessage is the same buffer the local
    ''' port fills, so replies from both ports end up in one string.
    ''' </summary>
    Private Sub OUTSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles OUTSerialPort.DataReceived
        Try
            RxON = True
            Dim strNow As String = OUTSerialPort.ReadExisting()
            SyncLock _RxMessageLock
                RxMessage &= strNow
            End SyncLock

            If _boolUseCOMStreaming Then
                _lstCOMStreaming.AddValue(strNow, clsSerialCOMStreamingSingleValue.eVerso.Rx)
            End If

            RxON = False
        Catch ex As Exception
            RxON = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Receive handler for the listening port; it feeds the same shared RxMessage as the other two
    ''' handlers.
    ''' </summary>
    Private Sub INSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles INSerialPort.DataReceived
        Try
            RxON = True
            Dim strNow As String = INSerialPort.ReadExisting()
            SyncLock _RxMessageLock
                RxMessage &= strNow
            End SyncLock
            '--- accoda alla serie letture
            If _boolUseCOMStreaming Then
                _lstCOMStreaming.AddValue(strNow, clsSerialCOMStreamingSingleValue.eVerso.Rx)
            End If

            RxON = False
        Catch ex As Exception
            RxON = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
        Application.DoEvents()
    End Sub
#End Region
#Region "--- Timers"
    '--- Non in v.3.55.15 THREADING
    Private Sub TimerGetDataTCPIP_TickOLD()
        Dim Length As Integer = 0

        '---     Reading Available Chars into a Char() Array...
        Dim TempRxString As New System.Text.StringBuilder
        ' Reads only when the client is connected, bytes are waiting and the stream is readable;
        ' with And, both Available and CanRead are evaluated even when the first is False.
        If TCPIPClient.Connected AndAlso (TCPIPClient.Available > 0 And TCPIPNetStr.CanRead) Then
            RxON = True
            '---------------------------------
            '--- effettua lettura multi parte
            '--- ex XOnlineParent
            '---------------------------------
            Dim ReadBuffer(TCPIPClient.ReceiveBufferSize) As Byte

            ' Keeps reading while DataAvailable reports more bytes, so a burst that arrives in
            ' several TCP segments is gathered in one call.
            Do
                ' Read returns how many bytes it actually placed, and only that count is decoded,
                ' so stale bytes from an earlier pass are ignored.
                Length = TCPIPNetStr.Read(ReadBuffer, 0, TCPIPClient.ReceiveBufferSize)
                Dim msg As String = System.Text.Encoding.Default.GetString(ReadBuffer, 0, Length)
                RxMessage &= msg
            Loop While TCPIPNetStr.DataAvailable
            RxON = False
        End If
    End Sub
    '--- Non in v.3.55.15 THREADING
    Private Sub TimerGetDataTCPIP_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Length As Integer = 0

        '---     Reading Available Chars into a Char() Array...
        Dim TempRxString As New System.Text.StringBuilder
        ' Unlike TimerGetDataTCPIP_TickOLD, it does not test Connected; a read happens whenever
        ' the stream is readable and the socket reports waiting bytes.
        If TCPIPNetStr.CanRead AndAlso TCPIPClient.Available > 0 Then
            '---------------------------------
            '--- effettua lettura multi parte
            '--- ex XOnlineParent
            '---------------------------------
            RxON = True
            ' The array bound is ReceiveBufferSize, so it holds one more element than Read is
            ' asked to fill: with a size of 8192 the array has 8193 bytes and each Read takes at
            ' most 8192.
            Dim ReadBuffer(TCPIPClient.ReceiveBufferSize) As Byte

            Do
                Length = TCPIPNetStr.Read(ReadBuffer, 0, TCPIPClient.ReceiveBufferSize)
                Dim msg As String = System.Text.Encoding.Default.GetString(ReadBuffer, 0, Length)
                RxMessage &= msg
            Loop While TCPIPNetStr.DataAvailable
            RxON = False
        End If
    End Sub
#End Region
#Region "--- RX"
    ''' <summary>
    ''' Waits for a reply without ever restarting its clock. The timeout is NewTimeout when it is
    ''' positive, privTCPIPNetworkRxTimeOut for the "TCPIP" channel, and privRxTimeOut otherwise.
    ''' </summary>
    Private Function ReadSerialForStart(Optional ByVal CallingFormName As String = "", Optional ByVal NewTimeout As Integer = 0, Optional ByVal strRispCompare As String = "") As Boolean
        ' Any runtime error in the wait jumps to noT1, which returns the False set below.
        On Error GoTo noT1
        Dim lngCarsRead As Long
        Dim dtStart As Date
        Dim lngOldLen As Long
        Dim inthybMaxTimeOutSeconds As Integer

        If NewTimeout > 0 Then
            inthybMaxTimeOutSeconds = NewTimeout
        ElseIf CallingFormName = "TCPIP" Then
            inthybMaxTimeOutSeconds = privTCPIPNetworkRxTimeOut
        Else
            inthybMaxTimeOutSeconds = privRxTimeOut
        End If

        ' Seeds the function result with False, so only the error path returns it and the normal
        ' exit returns True.
        ReadSerialForStart = False
        lngCarsRead = 0


        ' The start time is set only once here, so the loop runs for the whole timeout after the
        ' call unless strRispCompare is found first.
        dtStart = Now

        ' Polls the buffer the receive handlers fill; with strRispCompare empty, the loop always
        ' runs until the timeout ends.
        Do
            '--- se non messo sbrocca e cicla la preparaarray cfg
            Application.DoEvents()

            lngOldLen = lngCarsRead
            lngCarsRead = Len(RxMessage)

            If strRispCompare <> "" Then
                ' InStr searches the whole accumulated buffer, so the expected text is found even
                ' when it came in pieces or follows other data.
                If InStr(RxMessage, strRispCompare) > 0 Then
                    Exit Do
                End If
            End If
        Loop While DateDiff(DateInterval.Second, dtStart, Now) < inthybMaxTimeOutSeconds
        ' Returns True both on a match and on timeout, so the caller has to inspect RxMessage to
        ' know whether a reply arrived.
        Return True
        Exit Function
noT1:
        ' Shows the VB error number and description only when boolShowError is set; otherwise the
        ' failure is silent apart from the False result.
        If boolShowError Then MsgBox(Err.Number & " - " & Err.Description)
        Return ReadSerialForStart
    End Function
    ''' <summary>
    ''' Waits for a reply using an inactivity timeout: NewTimeout when positive, 1 second for
    ''' "TCPIP", RxTimeOut otherwise. FromScaricoLetture overrides all of these.
    ''' </summary>
    Private Function ReadSerial(Optional ByVal FromScaricoLetture As Boolean = False, Optional ByVal CallingFormName As String = "", Optional ByVal NewTimeout As Integer = 0, Optional ByVal strRispCompare As String = "") As Boolean
        On Error GoTo noT1
        Dim lngCarsRead As Long
        Dim dtStart As Date
        Dim lngOldLen As Long
        Dim inthybMaxTimeOutSeconds As Integer

        If NewTimeout > 0 Then
            inthybMaxTimeOutSeconds = NewTimeout
        ElseIf CallingFormName = "TCPIP" Then
            ' After a TCP send the wait is fixed at 1 second, unless NewTimeout was given.
            inthybMaxTimeOutSeconds = 1                 '' tempo minimo se legge dopo connessione tcp = 1 sec
        Else
            inthybMaxTimeOutSeconds = RxTimeOut
        End If

        '--- durante scarico letture aggiungiamo in seconds al timeout dato nella creazione dell'oggetto
        If FromScaricoLetture Then
            ' Replaces any timeout chosen above, NewTimeout included: with privRxTimeOut 5 and
            ' TimerMoreReadings 10, the loop allows 15 seconds of silence.
            inthybMaxTimeOutSeconds = privRxTimeOut + TimerMoreReadings
        End If

        ' Stays False unless the loop completes, so the noT1 path returns False.
        ReadSerial = False
        lngCarsRead = 0


        dtStart = Now

        Do
            '--- se non messo sbrocca e cicla la preparaarray cfg
            Application.DoEvents()

            ' Remembers the previous length so the loop can tell whether new characters arrived
            ' since the last poll.
            lngOldLen = lngCarsRead
            lngCarsRead = Len(RxMessage)

            '--- fa ripartire il timer se letti ulteriori caratteri sul canale 
            If lngOldLen < lngCarsRead Then
                ' Restarting the clock makes the timeout measure silence rather than total time:
                ' with a 2-second timeout and a character every second, the loop keeps going and
                ' ends 2 seconds after the last one.
                dtStart = Now
            End If

            ' A non-empty strRispCompare ends the wait as soon as it appears anywhere in
            ' RxMessage, without waiting for the line to go quiet.
            If strRispCompare <> "" Then
                If InStr(RxMessage, strRispCompare) > 0 Then
                    Exit Do
                End If
            End If
        Loop While DateDiff(DateInterval.Second, dtStart, Now) < inthybMaxTimeOutSeconds
        ' True means only that the wait ended, by match or by silence; the reply itself is in
        ' RxMessage.
        Return True
        Exit Function
noT1:
        If boolShowError Then MsgBox(Err.Number & " - " & Err.Description)
        Return ReadSerial
    End Function
#End Region
#Region "--- TX"
    ''' <summary>
    ''' Opens the chosen channel if needed, clears RxMessage and sends TxMessage followed by CRLF.
    ''' The channel names are "TCPIP", "OUT", "IN" and "LOCAL" or empty; any other name only clears
    ''' the buffer.
    ''' </summary>
    Private Sub WriteSerialOLD(Optional ByVal CallingFormName As String = "")
        '---     Sends ''TxMessage'' To The Serial Port Defined On ''COMMPortIndex''...
        '---             If It Is Already Open: Just Sends It
        '---             If It Is Closed: Preparing And Opening It
        Dim ByteToWrite() As Byte

        If CallingFormName = "TCPIP" Then
            '--- TCP IP Connection has no preparation
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            '--- Ricevitore esterno collegato al seriale
            If Not OUTSerialPort.IsOpen Then
                ' A closed OUT port is opened only when a port name is configured; with an empty
                ' OUTCOMUsed nothing is opened and the send branch below is skipped.
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    '--- nota: la reimpostazione caratteristiche seriale è da fare sempre
                    With OUTSerialPort
                        ' The OUT port is set to 9600 baud, 8 data bits, no parity and one stop
                        ' bit before every open.
                        .BaudRate = 9600
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Encoding = System.Text.Encoding.Default
                    End With
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            '--- Ricevitore in ascolto
            '--- prepara in frmIN... quando arriva un dato identifica receiver
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            ' The local port is opened at 115200 baud, 8N1, with no handshake and DTR and RTS off;
            ' an already open port keeps its settings.
            If Not LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                LocalSerialPort.PortName = LocalCOMUsed
                '--- nota: la reimpostazione caratteristiche seriale è da fare sempre
                With LocalSerialPort
                    .BaudRate = 115200
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                ' Open is outside the Try, so a missing or busy port raises its exception to the
                ' caller.
                LocalSerialPort.Open()
            End If
        End If

        ' Clearing before the send leaves only the reply to this message in the buffer for the
        ' read methods.
        RxMessage = ""
        Try
            If CallingFormName = "TCPIP" Then
                '--- Network Connection
                If IsNetOn Then
                    If TCPIPClient.Connected AndAlso TCPIPNetStr.CanWrite Then
                        ' TCP needs bytes, so the text plus CRLF is encoded with Encoding.Default,
                        ' the same encoding the serial ports use.
                        ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessage & vbCrLf)
                        TxON = True
                        TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then
                '--- Serial Port Connection (TX OUT)
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage & vbCrLf)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                '--- Serial Port Connection (NON usato)
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                    TxON = True
                    LocalSerialPort.Write(TxMessage & vbCrLf)
                    TxON = False
                End If
            End If
        Catch ex As Exception
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same channel handling as WriteSerialOLD, with three changes: the buffer clear takes
    ''' _RxMessageLock, the TCP branch checks only CanWrite, and the sent text is logged.
    ''' </summary>
    Private Sub WriteSerial(Optional ByVal CallingFormName As String = "")
        '---     Sends ''TxMessage'' To The Serial Port Defined On ''COMMPortIndex''...
        '---             If It Is Already Open: Just Sends It
        '---             If It Is Closed: Preparing And Opening It
        Dim ByteToWrite() As Byte

        If CallingFormName = "TCPIP" Then
            '--- TCP IP Connection has no preparation
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            '--- Ricevitore esterno collegato al seriale
            If Not OUTSerialPort.IsOpen Then
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    '--- nota: la reimpostazione caratteristiche seriale è da fare sempre
                    With OUTSerialPort
                        .BaudRate = 9600
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Encoding = System.Text.Encoding.Default
                    End With
                    ' The open runs before the Try, so an exception from Open goes to the caller
                    ' instead of the message box below.
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            '--- Ricevitore in ascolto
            '--- prepara in frmIN... quando arriva un dato identifica receiver
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            If Not LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                LocalSerialPort.PortName = LocalCOMUsed
                '--- nota: la reimpostazione caratteristiche seriale è da fare sempre
                With LocalSerialPort
                    .BaudRate = 115200
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                LocalSerialPort.Open()
            End If
        End If

        ' The clear holds the same lock as the handlers' appends, so a chunk arriving now lands
        ' either wholly before the clear and is discarded, or wholly after it and is kept.
        SyncLock _RxMessageLock
            RxMessage = ""
        End SyncLock
        Try
            If CallingFormName = "TCPIP" Then
                '--- Network Connection

                If IsNetOn Then
                    ' Only the stream's CanWrite is tested here, not TCPIPClient.Connected.
                    If TCPIPNetStr.CanWrite Then
                        ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessage & vbCrLf)
                        TxON = True
                        TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then
                '--- Serial Port Connection (TX OUT)
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage & vbCrLf)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                '--- Serial Port Connection (NON usato)
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                    TxON = True
                    LocalSerialPort.Write(TxMessage & vbCrLf)
                    TxON = False
                End If
            End If
            '--- TX stream
            If _boolUseCOMStreaming Then
                ' Logs the same text with CRLF as Tx, after the channel branches have run.
                _lstCOMStreaming.AddValue(TxMessage & vbCrLf, clsSerialCOMStreamingSingleValue.eVerso.Tx)
            End If
        Catch ex As Exception
            ' Clears TxON if the write threw between raising and lowering the flag.
            TxON = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same steps as WriteSerialOLD: opens the channel if needed, clears RxMessage
    ''' without the lock, and sends TxMessage with CRLF.
    ''' </summary>
    Private Sub WriteSerial2OLD(Optional ByVal CallingFormName As String = "")
        '---     In Other Version There Is One More Parameter But I Have No Idea What Is
        '---     It For And For What DeviceDataPortions Are Used For!
        '---     Sends ''TxMessage'' To The Serial Port Defined On ''COMMPortIndex''...
        '---             If It Is Already Open: Just Sends It
        '---             If It Is Closed: Preparing And Opening It
        Dim ByteToWrite() As Byte

        If CallingFormName = "TCPIP" Then
            '--- TCP IP Connection has no preparation
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            If Not OUTSerialPort.IsOpen Then
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    With OUTSerialPort
                        .BaudRate = 9600
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Encoding = System.Text.Encoding.Default
                    End With
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            If Not LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                LocalSerialPort.PortName = LocalCOMUsed
                With LocalSerialPort
                    .BaudRate = 115200
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                LocalSerialPort.Open()
            End If
        End If

        RxMessage = ""
        Try
            If CallingFormName = "TCPIP" Then
                If IsNetOn Then
                    If TCPIPClient.Connected AndAlso TCPIPNetStr.CanWrite Then
                        ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessage & vbCrLf)
                        TxON = True
                        TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage & vbCrLf)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                    TxON = True
                    LocalSerialPort.Write(TxMessage & vbCrLf)
                    TxON = False
                End If
            End If
        Catch ex As Exception
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same steps as WriteSerial, including the locked buffer clear, the CanWrite-only
    ''' TCP check and the Tx logging.
    ''' </summary>
    Private Sub WriteSerial2(Optional ByVal CallingFormName As String = "")
        '---     In Other Version There Is One More Parameter But I Have No Idea What Is
        '---     It For And For What DeviceDataPortions Are Used For!
        '---     Sends ''TxMessage'' To The Serial Port Defined On ''COMMPortIndex''...
        '---             If It Is Already Open: Just Sends It
        '---             If It Is Closed: Preparing And Opening It
        Dim ByteToWrite() As Byte

        If CallingFormName = "TCPIP" Then
            '--- TCP IP Connection has no preparation
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            If Not OUTSerialPort.IsOpen Then
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    With OUTSerialPort
                        .BaudRate = 9600
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Encoding = System.Text.Encoding.Default
                    End With
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            If Not LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                LocalSerialPort.PortName = LocalCOMUsed
                With LocalSerialPort
                    .BaudRate = 115200
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                LocalSerialPort.Open()
            End If
        End If

        ' Takes the same lock as the receive handlers, so the clear cannot split an append.
        SyncLock _RxMessageLock
            RxMessage = ""
        End SyncLock
        Try
            If CallingFormName = "TCPIP" Then
                If IsNetOn Then
                    If TCPIPNetStr.CanWrite Then
                        ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessage & vbCrLf)
                        TxON = True
                        TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage & vbCrLf)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                    TxON = True
                    LocalSerialPort.Write(TxMessage & vbCrLf)
                    TxON = False
                End If
            End If

            '--- TX stream
            If _boolUseCOMStreaming Then
                ' The logged text includes the CRLF terminator that was appended for sending.
                _lstCOMStreaming.AddValue(TxMessage & vbCrLf, clsSerialCOMStreamingSingleValue.eVerso.Tx)
            End If
        Catch ex As Exception
            TxON = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sends TxMessageGPRSAlive with CRLF over TCP only. It clears RxMessageGPRSAlive, a buffer of
    ''' its own, so a pending reply in RxMessage is left untouched.
    ''' </summary>
    Private Sub WriteGPRSAlive()
        '--- specifico per mantenimento gprs alive
        RxMessageGPRSAlive = ""
        Try
            ' Writes only when the network is up and the stream accepts writes; TxON is not raised
            ' and nothing is logged to the streaming list.
            If IsNetOn Then
                If TCPIPNetStr.CanWrite Then
                    Dim ByteToWrite As Byte()
                    ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessageGPRSAlive & vbCrLf)
                    TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                End If
            End If
        Catch ex As Exception
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same channel handling as WriteSerialOLD, but TxMessage is sent exactly as it is, with no
    ''' CRLF added.
    ''' </summary>
    Private Sub WriteSerialAskConnOLD(Optional ByVal CallingFormName As String = "")
        '---     In Other Version There Is One More Parameter But I Have No Idea What Is
        '---     It For And For What DeviceDataPortions Are Used For!
        '---     Sends ''TxMessage'' To The Serial Port Defined On ''COMMPortIndex''...
        '---             If It Is Already Open: Just Sends It
        '---             If It Is Closed: Preparing And Opening It
        Dim ByteToWrite() As Byte

        If CallingFormName = "TCPIP" Then
            '--- TCP IP Connection has no preparation
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            If Not OUTSerialPort.IsOpen Then
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    With OUTSerialPort
                        .BaudRate = 9600
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Encoding = System.Text.Encoding.Default
                    End With
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            ' Unlike the other write methods, it does not check that LocalCOMUsed is set before
            ' assigning the port name and opening the port.
            If Not LocalSerialPort.IsOpen Then
                LocalSerialPort.PortName = LocalCOMUsed
                With LocalSerialPort
                    .BaudRate = 115200
                    .Handshake = Handshake.None
                    .DtrEnable = False
                    .RtsEnable = False
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Encoding = System.Text.Encoding.Default
                End With
                LocalSerialPort.Open()
            End If
        End If

        RxMessage = ""
        Try
            If CallingFormName = "TCPIP" Then
                If IsNetOn Then
                    If TCPIPClient.Connected AndAlso TCPIPNetStr.CanWrite Then
                        ' No terminator is appended, so TxMessage must already contain whatever
                        ' ending the device expects.
                        ByteToWrite = System.Text.Encoding.Default.GetBytes(TxMessage)
                        TxON = True
                        TCPIPNetStr.Write(ByteToWrite, 0, ByteToWrite.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen AndAlso LocalCOMUsed <> "" Then
                    TxON = True
                    ' Uses the port's Encoding, Encoding.Default as set when it was opened,
                    ' matching the bytes the TCP branch sends.
                    LocalSerialPort.Write(TxMessage)
                    TxON = False
                End If
            End If
        Catch ex As Exception
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Sub
#End Region

End Class
