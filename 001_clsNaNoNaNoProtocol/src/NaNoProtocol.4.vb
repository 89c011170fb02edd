' Runs the request/reply exchanges of the device protocol over a local serial port, an output
' serial port (also driven as a GSM modem) or a TCP/IP network stream, chosen by the
' CallingFormName string ("TCPIP", "OUT", "IN", "LOCAL" or empty). Outgoing text passes through
' the shared TxMessage field. Replies are read from the shared RxMessage and RxMessageOUT fields,
' which other code fills, while TxON and RxON mark a transmit or receive in progress. The cmd*
' functions build a frame, send it with WriteSerial, and for TCP/IP start a ricevi thread that
' watches RxMessage until a terminator or an idle timeout. The caller sleeps until that thread
' clears RxON, then parses the reply into a "NAME,value" string, or "" on failure. Because all of
' this state is shared, a second exchange started before the first ends would overwrite TxMessage
' and RxMessage.
Option Explicit On
Option Strict On
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Partial Public Class NaNoProtocol
    ''' <summary>
    ''' The receive loops sleep 100 ms per pass and stop after privTCPIPNetworkRxTimeOut * TAGSIZE
    ''' idle passes, so a timeout value of 3 gives a limit of 30 passes, about 3 s with no new data.
    ''' </summary>
    Private Const TAGSIZE As Integer = 10  'dimensione (in bit) di ciascun tag di dato

    ''' <summary>
    ''' Opens the selected serial port on demand, then writes TxMessage unchanged to the channel
    ''' picked by CallingFormName. OUT opens at 9600 8N1. LOCAL or empty opens at 115200 8N1 with no
    ''' handshake and DTR/RTS off. "IN" only pumps messages. Send errors appear only when
    ''' boolShowError is set; otherwise they are swallowed, and the caller gets no result to test.
    ''' </summary>
    Private Sub WriteSerialAskConn(Optional ByVal CallingFormName As String = "")
        Dim buffer() As Byte

        ' TCPIP opens nothing here: the network stream must already exist, and it is only checked
        ' below through IsNetOn and CanWrite.
        If CallingFormName = "TCPIP" Then
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            'Invia comando ad una periferica
            If Not OUTSerialPort.IsOpen Then
                ' With OUTCOMUsed empty the port stays closed, so the IsOpen test further down
                ' skips the write.
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    OUTSerialPort.BaudRate = 9600
                    OUTSerialPort.Parity = IO.Ports.Parity.None
                    OUTSerialPort.DataBits = 8
                    OUTSerialPort.StopBits = IO.Ports.StopBits.One
                    OUTSerialPort.Encoding = System.Text.Encoding.Default
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            ' This port setup runs outside the Try, so an exception from Open reaches the caller
            ' instead of the MsgBox handler.
            If Not LocalSerialPort.IsOpen Then
                LocalSerialPort.PortName = LocalCOMUsed
                LocalSerialPort.BaudRate = 115200
                LocalSerialPort.Handshake = IO.Ports.Handshake.None
                LocalSerialPort.DtrEnable = False
                LocalSerialPort.RtsEnable = False
                LocalSerialPort.Parity = IO.Ports.Parity.None
                LocalSerialPort.DataBits = 8
                LocalSerialPort.StopBits = IO.Ports.StopBits.One
                LocalSerialPort.Encoding = System.Text.Encoding.Default
                LocalSerialPort.Open()
            End If
        End If
        ' Clearing the shared reply buffer before sending means any later terminator search sees
        ' only text that arrived after this send.
        RxMessage = ""
        Try
            If CallingFormName = "TCPIP" Then
                If IsNetOn Then
                    If TCPIPNetStr.CanWrite Then
                        ' Encoding.Default matches the Encoding set on both serial ports, so the
                        ' same TxMessage produces the same bytes on every channel.
                        buffer = Encoding.Default.GetBytes(TxMessage)
                        'Invia il messaggio
                        TxON = True
                        TCPIPNetStr.Write(buffer, 0, buffer.Length)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "OUT" Then 'aggiunto con la versione a canarini colorati
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage)
                        TxON = False
                    ElseIf _boolUseCOMStreaming Then
                        TxON = True
                        OUTSerialPort.Write(TxMessage)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                If LocalSerialPort.IsOpen Then
                    If LocalCOMUsed <> "" Then
                        TxON = True
                        LocalSerialPort.Write(TxMessage)
                        TxON = False
                    ElseIf _boolUseCOMStreaming Then
                        TxON = True
                        LocalSerialPort.Write(TxMessage)
                        TxON = False
                    End If

                End If
            End If
            ' The streaming log records TxMessage whenever streaming is on, even if none of the
            ' branches above actually wrote it.
            If _boolUseCOMStreaming Then
                _lstCOMStreaming.AddValue(TxMessage, clsSerialCOMStreamingSingleValue.eVerso.Tx)
            End If

        Catch ex As Exception
            If boolShowError Then
                MsgBox(ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sends the raw string s on the OUT port only; every other channel just pumps messages. When
    ''' this method opens the port it sets RTS/CTS handshake, DTR and RTS on, and a 3 s write
    ''' timeout. If the port is already open, the settings from WriteSerialAskConn stay in force.
    ''' RxMessageOUT and DataReady are reset first, so ReadModemGSM sees only the modem's new
    ''' answer.
    ''' </summary>
    Private Sub WriteModemGSM(ByVal s As String, Optional ByVal CallingFormName As String = "")
        RxMessageOUT = ""
        DataReady = False

        If CallingFormName = "TCPIP" Then
            Application.DoEvents()
        ElseIf CallingFormName = "OUT" Then
            'Invia comando ad una periferica
            If Not OUTSerialPort.IsOpen Then
                If OUTCOMUsed <> "" Then
                    OUTSerialPort.PortName = OUTCOMUsed
                    OUTSerialPort.BaudRate = 9600
                    OUTSerialPort.DtrEnable = True
                    OUTSerialPort.Handshake = IO.Ports.Handshake.RequestToSend
                    OUTSerialPort.RtsEnable = True
                    OUTSerialPort.Parity = IO.Ports.Parity.None
                    OUTSerialPort.DataBits = 8
                    OUTSerialPort.StopBits = IO.Ports.StopBits.One
                    OUTSerialPort.Encoding = System.Text.Encoding.Default
                    OUTSerialPort.WriteTimeout = 3000
                    OUTSerialPort.Open()
                End If
            End If
        ElseIf CallingFormName = "IN" Then
            Application.DoEvents()
        ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
            Application.DoEvents()
        End If
        RxMessageOUT = ""
        Try
            If CallingFormName = "TCPIP" Then
                Application.DoEvents()
            ElseIf CallingFormName = "OUT" Then
                If OUTSerialPort.IsOpen Then
                    If OUTCOMUsed <> "" Then
                        TxON = True
                        OUTSerialPort.Write(s)
                        TxON = False
                    End If
                End If
            ElseIf CallingFormName = "IN" Then
                Application.DoEvents()
            ElseIf CallingFormName = "LOCAL" Or CallingFormName = "" Then
                Application.DoEvents()
            End If

        Catch ex As Exception
            If boolShowError Then
                MsgBox(ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Polls RxMessageOUT, which other code fills, and does no reading itself. Rapido selects the
    ''' idle timeout in seconds: 1→0.5, 2→60, 3→3, 4→2, 5→5, 6→6. Any other value uses NewTimeout
    ''' when it is positive, else privRxTimeOut + 3. The method returns True when anything at all
    ''' was received.
    ''' </summary>
    Private Function ReadModemGSM(Optional ByVal Rapido As Integer = 0, Optional ByVal FromScaricoLetture As Boolean = False, Optional ByVal CallingFormName As String = "", Optional ByVal NewTimeout As Integer = 0, Optional ByVal strRispCompare As String = "") As Boolean
        Dim length As Long
        Dim Temp1 As Date
        Dim Templ1 As Long
        Dim RetValue As Boolean
        ' A Double so that Rapido 1 can ask for half a second.
        Dim intCountTimeOut As Double  'sostituisce un timeout
        RetValue = False

        If Rapido = 1 Then
            intCountTimeOut = 0.5
        ElseIf Rapido = 2 Then
            intCountTimeOut = 60
        ElseIf Rapido = 3 Then
            intCountTimeOut = 3
        ElseIf Rapido = 4 Then
            intCountTimeOut = 2
        ElseIf Rapido = 5 Then
            intCountTimeOut = 5
        ElseIf Rapido = 6 Then 'Aggiunto con canarini colorati per uso con gestore telecontrollo
            intCountTimeOut = 6

        ElseIf NewTimeout > 0 Then
            intCountTimeOut = NewTimeout
        Else
            intCountTimeOut = privRxTimeOut + 3
        End If

        length = 0
        ' Temp1 holds the time of the last growth of RxMessageOUT, so the timeout counts idle time
        ' rather than total time.
        Temp1 = Now

        Do
            Application.DoEvents()
            Templ1 = length
            length = Len(RxMessageOUT)
            ' For example, with Rapido 3, if 10 characters arrive at second 2, Temp1 moves to
            ' second 2 and the loop ends near second 5 unless more text arrives.
            If Templ1 < length Then
                'aggiorna i dati della connessione.
                Temp1 = Now
            End If

            Application.DoEvents() 'command fondamentale per inserirla qui 

            ' In dial mode (Rapido 2), "CONNECT" ends the wait normally. "BUSY" or any reply
            ' containing "NO " returns False at once without waiting for the timeout.
            If Rapido = 2 Then
                If InStr(1, RxMessageOUT, "CONNECT") > 0 Then Exit Do
                If InStr(1, RxMessageOUT, "BUSY") > 0 Then
                    'richiamo rapido
                    Temp1 = DateAdd(DateInterval.Second, -intCountTimeOut - 2, Now)
                    Return RetValue
                End If
                ' The substring test "NO " covers every modem reply of that form, including the
                ' three listed below.
                If InStr(1, RxMessageOUT, "NO ") > 0 Then
                    'nessuna risposta immetto timeout
                    'inoltre
                    'NO DIALTONE
                    'NO ANSWER
                    'NO CARRIER
                    Temp1 = DateAdd(DateInterval.Second, -intCountTimeOut - 2, Now)
                    Return RetValue
                End If
            End If
            ' When a specific answer is expected, the loop stops as soon as it appears instead of
            ' waiting out the idle time.
            If strRispCompare <> "" Then
                If InStr(RxMessageOUT, strRispCompare) > 0 Then Exit Do
            End If
            Application.DoEvents()
        Loop Until DateDiff(DateInterval.Second, Temp1, Now) >= intCountTimeOut
        ' The result only says whether text arrived, even after a timeout, so callers must inspect
        ' RxMessageOUT for its content.
        If Len(RxMessageOUT) > 0 Then
            RetValue = True
        End If

        ReadModemGSM = RetValue


    End Function
    ''' <summary>
    ''' Waits through ReadSerialForStart with a number chosen by the expected banner: 4 for SERIALE,
    ''' 2 for MODEM, 15 for P2P, and 2 otherwise. It returns False when that call fails, because the
    ''' default of the function is False.
    ''' </summary>
    Private Function TestIsConnWT(Optional ByVal CallingFormName As String = "", Optional ByVal strRispCompare As String = "") As Boolean
        Dim RetValue As Boolean
        RetValue = False
        Dim RTx As String
        If strRispCompare = "SERIALE" Then
            'cerca una norma poichè alcuni card non rispondono tipo p2p(all 43 s)
            If Not ReadSerialForStart(CallingFormName, 4, "SERIALE") Then
                Exit Function
            End If
        ElseIf strRispCompare = "MODEM" Then
            'cerca una norma poichè alcuni card non rispondono tipo p2p(all 43 s)
            If Not ReadSerialForStart(CallingFormName, 2, "MODEM") Then
                Exit Function
            End If
        ElseIf strRispCompare = "P2P" Then
            'cerca una norma poichè alcuni card non rispondono tipo p2p(all 43 s)
            If Not ReadSerialForStart(CallingFormName, 15, "P2P") Then
                Exit Function
            End If
        Else
            'cerca una norma poichè alcuni card non rispondono tipo p2p(all 43 s)
            If Not ReadSerialForStart(CallingFormName, 2, "") Then
                Exit Function
            End If
        End If

        RTx = RxMessage
        ' Any of the three banners counts as connected, whatever strRispCompare asked for: a MODEM
        ' request answered with text containing "P2P" still returns True.
        If InStr(1, RTx, "SERIALE") > 0 Or InStr(1, RTx, "MODEM") > 0 Or InStr(1, RTx, "P2P") > 0 Then
            RetValue = True
        Else
            RetValue = False
        End If
        TestIsConnWT = RetValue
    End Function
    ''' <summary>
    ''' Sums the Asc code of every character, reduces the sum Mod 256, then uses that value Mod the
    ''' table length as an index into charset to pick one character. Example: "AB" gives 65 + 66 =
    ''' 131, 131 Mod 256 = 131, and index 131 Mod charset.Length. An empty string sums to 0 and
    ''' yields the first table character.
    ''' </summary>
    Private Function calcolachecksum(ByVal stringa As String) As String
        Dim valore As Integer
        Dim risultato As Integer
        Dim charset As String
        Dim I As Integer
        charset = "0Pp!1AQaq" & Chr(34) & "2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy" & vbLf & "*:JZjz+;Kk,<Ll" & vbCr & "-=Mm.>Nn/?Oo"
        valore = 0
        For I = 0 To stringa.Length - 1
            valore = valore + Asc(stringa.Substring(I, 1))
        Next
        ' Reducing to 0–255 first makes the index depend only on the low byte of the sum before it
        ' wraps to the table size.
        risultato = valore Mod 256
        calcolachecksum = charset.Substring(risultato Mod charset.Length, 1)
    End Function
    ''' <summary>
    ''' Sends CharUsedForComm &amp; "=ZZ" and accepts the reply only if it starts with that same
    ''' text. The four-character comparison can match only when CharUsedForComm is one character. It
    ''' also requires "DWN" in the three characters starting five from the end. On success it
    ''' returns the prefix, a comma and the reply from its third character on, so "ZZ" appears again
    ''' after the comma. Otherwise it returns "".
    ''' </summary>
    Private Function cmdZZ(Optional ByVal CallingFormName As String = "") As String
        Dim RTx As String
        Dim RetValue As String

        cmdZZ = ""
        TxMessage = ""
        RetValue = ""
        TxMessage = CharUsedForComm & "=ZZ"
        WriteSerial(CallingFormName)
        ' A failed read leaves the function value "", as set above.
        If Not ReadSerial(True, CallingFormName, 0, "In comm") Then
            Exit Function
        End If

        RTx = RxMessage
        If Mid(RTx, 1, 4) = CharUsedForComm & "=ZZ" Then
            ' For a reply 20 characters long this reads characters 15–17, so "DWN" must be
            ' followed by exactly three more characters.
            If Mid(RTx, Len(RTx) - 5, 3) = "DWN" Then
                RetValue = CharUsedForComm & "=ZZ," & Mid(RTx, 3)
            Else
                RetValue = ""
            End If
        Else
            RetValue = ""
        End If
        ' Clearing the buffer keeps this reply from matching the terminator search of the next
        ' command.
        RxMessage = ""
        cmdZZ = RetValue


    End Function
    ''' <summary>
    ''' Works only over TCPIP; every other channel gets "N/A". Sends "C*SNG" &amp; destination &amp;
    ''' CharUsedForComm &amp; "=MID," &amp; message &amp; "*!". A ricevi thread waits for "*!" plus
    ''' CRLF while this thread sleeps, and then ReadSerial is checked. The value is the text between
    ''' the first "=" of the reply and the next "*!".
    ''' </summary>
    Private Function cmdMID(ByVal strMessage As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim RetValue As String
        Dim RTx As String
        Dim PosizionePrimaParentesi As Integer
        Dim PosizioneSecondaPARENTESI As Integer
        Dim code As String
        Dim th As Thread

        If CallingFormName <> "TCPIP" Then
            Return "N/A"
        End If

        TxMessage = ""
        RetValue = ""
        TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=MID," & strMessage & "*!"
        ' RxON must be True before the thread starts, or ricevi's While RxON loop would end at
        ' once and the wait below would return immediately.
        RxON = True
        WriteSerial(CallingFormName)
        'Attende ACK
        th = New Thread(AddressOf ricevi)
        th.Start("*!" & vbCrLf)

        ' This loop blocks the calling thread without pumping messages until ricevi finds the
        ' terminator or times out.
        Do While RxON
            Thread.Sleep(200)
        Loop

        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Return ""
        End If

        RTx = RxMessage
        ' Example: destination "201" and reply "C*SNG201MID=5*!" put "=" at position 12 and "*!"
        ' at 14, so Mid(RTx, 13, 1) gives "5" and the result is "MID,5".
        If InStr(RTx, "C*SNG" & DeviceDestination & "MID=") > 0 Then
            'ho trovato
            PosizionePrimaParentesi = InStr(RTx, "=")
            PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!")
            'secondo me qui c'è un errore perchè lo strumento invia =0 se CRC è errato.
            If PosizioneSecondaPARENTESI > 0 Then
                code = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 1)
                RetValue = "MID," & code
            Else
                RetValue = ""
            End If
        Else
            RetValue = ""
        End If

        RxMessage = ""
        cmdMID = RetValue
    End Function
    ''' <summary>
    ''' Serial form of the MTL read, with the same logic as the non-TCPIP branch of cmdMTL: it sends
    ''' CharUsedForComm &amp; "&lt;MTL" and expects a reply starting with "MTL:".
    ''' </summary>
    Private Function cmdMTLOLD(Optional ByVal CallingFormName As String = "") As String
        Dim RetValue As String
        Dim RTx As String
        Dim PosizionePrimaParentesi As Integer
        Dim PosizioneSecondaPARENTESI As Integer
        Dim MyValue As String

        cmdMTLOLD = ""
        TxMessage = ""
        RetValue = ""
        TxMessage = CharUsedForComm & "<MTL"
        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Exit Function
        End If

        RTx = RxMessage
        If Mid(RTx, 1, 4) = "MTL:" Then
            PosizionePrimaParentesi = InStr(RTx, ":")
            PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!" & vbCrLf)
            If PosizioneSecondaPARENTESI > 0 Then
                ' The length subtracts 2, so the character just before the terminator is excluded:
                ' "MTL:123*!" plus CRLF yields "12".
                MyValue = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 2)
                RetValue = "MTL," & MyValue
            Else
                RetValue = ""
            End If
        Else
            RetValue = ""
        End If

        RxMessage = ""
        cmdMTLOLD = RetValue
    End Function
    ''' <summary>
    ''' Reads MTL either over TCPIP, with the "C*SNG" destination frame and a ricevi wait like
    ''' cmdMID, or over serial, with the plain "&lt;MTL" request. Both branches return "MTL," &amp;
    ''' value, or "" when the read or the parse fails.
    ''' </summary>
    Private Function cmdMTL(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim RetValue As String
        Dim RTx As String
        Dim code As String
        Dim PosizionePrimaParentesi As Integer
        Dim PosizioneSecondaPARENTESI As Integer
        Dim myThread As Thread

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            RetValue = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<MTL*!"
            RxON = True
            WriteSerial(CallingFormName)
            'Attende ACK
            myThread = New Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)

            Do While RxON
                Thread.Sleep(200)
            Loop

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If
            RTx = RxMessage
            If InStr(RTx, "C*SNG" & DeviceDestination & "MTL:") > 0 Then
                ' The value starts after the first ":" in the whole reply, so a colon earlier in
                ' RxMessage would shift the extracted text.
                PosizionePrimaParentesi = InStr(RTx, ":")
                PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!")
                If PosizioneSecondaPARENTESI > 0 Then
                    ' Subtracting 2 rather than cmdMID's 1 drops the character just before "*!".
                    code = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 2)
                    RetValue = "MTL," & code
                Else
                    RetValue = ""
                End If
            Else
                RetValue = ""
            End If
            RxMessage = ""
            cmdMTL = RetValue
        Else
            TxMessage = ""
            RetValue = ""
            TxMessage = CharUsedForComm & "<MTL"
            WriteSerial(CallingFormName)
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If

            RTx = RxMessage
            If Mid(RTx, 1, 4) = "MTL:" Then
                PosizionePrimaParentesi = InStr(RTx, ":")
                PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!" & vbCrLf)
                If PosizioneSecondaPARENTESI > 0 Then
                    code = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 2)
                    RetValue = "MTL," & code
                Else
                    RetValue = ""
                End If
            Else
                RetValue = ""
            End If

            RxMessage = ""
            cmdMTL = RetValue
        End If

    End Function
    ''' <summary>
    ''' Same exchange and parsing as cmdMTL, but for the MMS request. Over TCPIP it returns "MMS,"
    ''' &amp; value after the ricevi wait, and over serial it expects a reply starting with "MMS:".
    ''' </summary>
    Private Function cmdMMS(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim RetValue As String
        Dim RTx As String
        Dim PosizionePrimaParentesi As Integer
        Dim PosizioneSecondaPARENTESI As Integer
        Dim MyValue As String
        Dim myThread As Thread

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            RetValue = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<MMS*!"
            RxON = True
            WriteSerial(CallingFormName)
            'Attende ACK
            myThread = New Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)

            Do While RxON
                Thread.Sleep(200)
            Loop
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If

            RTx = RxMessage
            If InStr(RTx, "C*SNG" & DeviceDestination & "MMS:") > 0 Then
                PosizionePrimaParentesi = InStr(RTx, ":")
                PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!")
                If PosizioneSecondaPARENTESI > 0 Then
                    MyValue = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 2)
                    RetValue = "MMS," & MyValue
                Else
                    RetValue = ""
                End If
            Else
                RetValue = ""
            End If
            RxMessage = ""
            cmdMMS = RetValue
        Else
            TxMessage = ""
            RetValue = ""
            TxMessage = CharUsedForComm & "<MMS"
            WriteSerial(CallingFormName)
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If

            RTx = RxMessage
            If Mid(RTx, 1, 4) = "MMS:" Then
                PosizionePrimaParentesi = InStr(RTx, ":")
                PosizioneSecondaPARENTESI = InStr(PosizionePrimaParentesi + 1, RTx, "*!" & vbCrLf)
                If PosizioneSecondaPARENTESI > 0 Then
                    MyValue = Mid(RTx, PosizionePrimaParentesi + 1, PosizioneSecondaPARENTESI - PosizionePrimaParentesi - 2)
                    RetValue = "MMS," & MyValue
                Else
                    RetValue = ""
                End If
            Else
                RetValue = ""
            End If

            RxMessage = ""
            cmdMMS = RetValue
        End If
    End Function
    ''' <summary>
    ''' Writes an MMS value and reports "MMSWOK" when the acknowledgement text is found in the
    ''' reply, "MMSWKO" when it is not, and "" when ReadSerial fails. Over TCPIP the frame is
    ''' wrapped in the "C*SNG" destination envelope, and over serial it is sent bare.
    ''' </summary>
    Private Function cmdMMSW(ByVal strValue As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim RetValue As String
        Dim RTx As String
        Dim th As Thread

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            RetValue = ""
            ' Right("0" & strValue, 1) sends a single character: "7" gives "7", "12" gives "2",
            ' and an empty string gives "0".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">MMS" & Right("0" & strValue, 1) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            'Attende ACK
            th = New Thread(AddressOf ricevi)
            th.Start("*!" & vbCrLf)

            ' Unlike the other TCPIP waits, this loop also pumps UI messages while sleeping.
            Do While RxON
                Application.DoEvents()
                Thread.Sleep(200)
            Loop

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If    'Attende ACK

            'Non vedo se c'è ACK...
            RTx = RxMessage
            ' The acknowledgement must be the exact text "C*SNG" & destination & "MMS:>*!"; any
            ' other reply counts as a failed write.
            If InStr(RTx, "C*SNG" & DeviceDestination & "MMS:>" & "*!") > 0 Then
                'ho trovato
                RetValue = "MMSWOK"
            Else
                RetValue = "MMSWKO"
            End If

            RxMessage = ""
            cmdMMSW = RetValue
        Else
            TxMessage = ""
            RetValue = ""
            TxMessage = CharUsedForComm & ">MMS" & Right("0" & strValue, 1)
            WriteSerial(CallingFormName)
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Return RetValue
            End If    'Attende ACK

            'Non vedo se c'è ACK...
            RTx = RxMessage
            ' Over serial the acknowledgement must include the trailing CRLF.
            If InStr(RTx, "MMS:>*!" & vbCrLf) > 0 Then
                RetValue = "MMSWOK"
            Else
                RetValue = "MMSWKO"
            End If

            RxMessage = ""
            cmdMMSW = RetValue
        End If
    End Function

    ''' <summary>
    ''' Runs on a worker thread and reads no socket itself. It watches RxMessage, which other code
    ''' fills, and clears RxON when strCmpr appears, keeping the reply. After too many idle passes
    ''' it clears RxON and empties RxMessage, so the waiting caller then finds nothing to parse. The
    ''' idle counter restarts whenever RxMessage grows.
    ''' </summary>
    Private Sub ricevi(ByVal strCmpr As Object)
        Dim length As Long
        Dim contatore As Integer
        Dim buf As Integer = 0
        Dim Packet As New System.Text.StringBuilder
        Dim Templ1 As Long

        length = 0
        contatore = 0
        Templ1 = 0

        While RxON
            Try
                ' The terminator arrives as Object because Thread.Start passes a single Object
                ' argument.
                If InStr(RxMessage, strCmpr.ToString) > 0 Then
                    RxON = False
                    Exit While
                End If

                ' With privTCPIPNetworkRxTimeOut = 3 the limit is 30, so the loop gives up on the
                ' 31st consecutive pass without growth.
                If contatore > privTCPIPNetworkRxTimeOut * TAGSIZE Then 'moltiplicato per 10 perche TAGSIZE 
                    RxON = False
                    RxMessage = ""
                    Exit While
                End If

                contatore = contatore + 1
                Application.DoEvents()
                length = Len(RxMessage)

                ' Templ1 keeps the longest length seen, so if RxMessage shrinks, the counter does
                ' not restart until the text grows past that earlier maximum.
                If Templ1 < length Then
                    Templ1 = length
                    contatore = 0
                End If

                Thread.Sleep(100)



            Catch ex As Exception
                Application.DoEvents()
                RxON = False
                RxMessage = ""
                Exit Sub
            End Try
        End While


    End Sub
    ''' <summary>
    ''' Reads TCPIPNetStr directly, appending each decoded chunk to RxMessage until strCmpr appears.
    ''' It stops on a zero-byte read or after the idle limit, clearing RxMessage in both cases. The
    ''' counter restarts on every chunk received. On an exception it clears RxON but leaves
    ''' RxMessage as it was.
    ''' </summary>
    Private Sub riceviOLD(ByVal strCmpr As Object)
        Dim buf As Integer = 0
        Dim Packet As New System.Text.StringBuilder

        Dim contatore As Integer

        contatore = 0

        While RxON

            ' The array holds 8130 bytes, and Read below asks for at most 8129.
            Dim RxBuff(8129) As Byte 'Buffer data
            Dim newValue As String = ""

            Try
                'ReadTimeout = - 1 indica a singolo thread di leggere
                'i dati dalla connessione ad una volta.
                ' in caso contrario bisogna controllare che ha letto tutti i
                'dati se esiste altro letto.
                TCPIPNetStr.ReadTimeout = -1
                'Legge l'input stream utilizzando lo Stream NetStr
                If TCPIPNetStr.DataAvailable Then
                    contatore = 0
                    buf = TCPIPNetStr.Read(RxBuff, 0, 8129)
                    'Converte da byte a stringa
                    newValue = Encoding.Default.GetString(RxBuff, 0, buf)

                    'Nessun dato ricevuto...
                    If buf = 0 Then
                        RxON = False
                        RxMessage = ""
                        Exit While
                    End If

                    'SNG201=CMD?*!
                    'Costruisce il messaggio appena ricevuto

                    RxMessage = RxMessage & newValue
                    If InStr(RxMessage, strCmpr.ToString) > 0 Then
                        RxON = False
                    End If
                Else
                    ' There is no Exit While here; clearing RxON ends the loop at the next While
                    ' test, after one more sleep.
                    If contatore > privTCPIPNetworkRxTimeOut * TAGSIZE Then 'moltiplicato per 10 perche TAGSIZE
                        RxON = False
                        RxMessage = ""
                    End If
                End If
                Thread.Sleep(100)
                contatore = contatore + 1
                Application.DoEvents()
            Catch ex As Exception
                Application.DoEvents()
                RxON = False
                Exit Sub
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Works like ricevi, but the terminator alone does not end the wait. The five characters after
    ''' the first one are read as a count, and the message is complete only when its length reaches
    ''' count * 8 + 6. For example, a count of 00010 needs at least 86 characters. If those
    ''' characters are not numeric, CInt throws and the inner handler clears RxMessage and stops.
    ''' </summary>
    Private Sub riceviConfiguratore(ByVal strCmpr As Object)
        Dim length As Long
        Dim contatore As Integer
        Dim buf As Integer = 0
        Dim Packet As New System.Text.StringBuilder
        Dim Templ1 As Long

        length = 0
        contatore = 0
        Templ1 = 0

        While RxON
            Try
                If InStr(RxMessage, strCmpr.ToString) > 0 Then
                    ' The count field is read only once the message is longer than 6 characters. A
                    ' terminator that arrives with a short message keeps the loop waiting, and the
                    ' idle timeout still applies.
                    If RxMessage.Length > 6 Then
                        Try
                            'alcune misure hanno valori > di 16 bit cioè binary bigger than 65535
                            Dim x As Integer = CInt(RxMessage.Substring(1, 5)) * 8
                            If RxMessage.Length >= x + 6 Then
                                RxON = False
                                Exit While
                            End If
                        Catch ex As Exception
                            RxMessage = ""
                            RxON = False
                            Exit While
                        End Try

                    End If
                End If

                If contatore > privTCPIPNetworkRxTimeOut * TAGSIZE Then 'moltiplicato per 10 perche TAGSIZE 
                    RxON = False
                    RxMessage = ""
                    Exit While
                End If
                contatore = contatore + 1
                Application.DoEvents()
                length = Len(RxMessage)

                If Templ1 < length Then
                    Templ1 = length
                    contatore = 0
                End If

                Thread.Sleep(100)


            Catch ex As Exception
                Application.DoEvents()
                RxON = False
                RxMessage = ""
                Exit Sub
            End Try
        End While
    End Sub

End Class
