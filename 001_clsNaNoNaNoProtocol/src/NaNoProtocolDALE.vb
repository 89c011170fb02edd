' Sends one-line text commands to a device and turns its replies into short comma-joined result
' strings, over a network link (CallingFormName "TCPIP") or a serial/modem link (any other value).
' Every command follows the same path: build TxMessage, send it with WriteSerial, get the reply
' through ReadSerial, parse RxMessage, then clear RxMessage, so TxMessage and RxMessage are class
' state that one exchange holds from start to finish. On the network path each frame is wrapped as
' "C*SNG" + destination + payload + "*!", RxON is raised, a ricevi thread is started, and the
' method waits for RxON to drop before calling ReadSerial. Read commands ("<") return "TAG,value";
' write commands (">" or "=") return TAG plus "OK" or "KO" depending on the acknowledgement; a
' failed read or any runtime error returns "". The functions ending in OLD are serial-only forms
' with the same shape.
Imports System.IO.Ports


Partial Public Class NaNoProtocol


    ' *********************************************************************************************************************
    ' *********************************************************************************************************************
    ' *** FUNZIONI DI MESSAGGIO
    Private Function cmdYGG(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' cmdYGG reads a three-character value; e.g. a serial reply "YGG:012*!" + CRLF gives
        ' "YGG,012". The result is "" when ReadSerial fails, when the reply lacks the expected tag
        ' and colon, when no end marker follows the colon, or when a runtime error reaches
        ' ErrorHandler, so callers must treat "" as "no usable answer".
        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        ' Only the string "TCPIP" selects the network branch; any other CallingFormName, including
        ' the empty default, takes the serial branch below.
        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            ' Setting the function result to "" before any I/O is what makes each early Exit
            ' Function below return "" when ReadSerial reports failure.
            cmdYGG = ""
            ' Network frame: "C*SNG", the destination id, CharUsedForComm, the "<YGG" read
            ' request, then the "*!" terminator.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<YGG" & "*!"
            ' RxON is raised before the write and before the receiver thread starts, so a clear
            ' made by the receiving side cannot arrive first and then be overwritten by this
            ' assignment, which would leave the wait loop below spinning.
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            ' The argument handed to ricevi is the same "*!" + CRLF end marker that ReadSerial
            ' gets below.
            Tr_ric.Start("*!" & vbCrLf)
            ' This loop ends only when RxON goes back to False. Nothing in this method clears it,
            ' so the call blocks until the receiving side does. DoEvents keeps the form responsive
            ' while it waits; the caller holds Busy, so a second command started meanwhile returns
            ' at its own Busy check and leaves the shared fields alone.
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            ' ReadSerial runs only after the wait loop ends; a False return leaves cmdYGG at "".
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                ' The reply counts only if it contains the prefix with the same destination
                ' followed by "YGG:", compared case-sensitively; a reply carrying another device
                ' id yields "".
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "YGG" & ":", CompareMethod.Binary) > 0 Then
                    ' The value starts after the first colon anywhere in the reply, which is not
                    ' necessarily the one inside the matched tag.
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    ' On the network path the end marker searched for is "*!"; it only confirms
                    ' that a terminator exists, because the value length is fixed at three.
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, "*!", CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        ' Exactly three characters after the colon are taken no matter where the
                        ' terminator sits, so leading zeros survive: "...YGG:007*!" gives
                        ' "YGG,007".
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, 3)
                        ReplyGroupV1 = "YGG" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                ' RxMessage is cleared after parsing so the next command does not parse this reply
                ' again.
                RxMessage = ""
                cmdYGG = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdYGG = ""
            ' Serial frame has no destination and no "*!" wrapper: just CharUsedForComm followed
            ' by "<YGG".
            TxMessage = CharUsedForComm & "<YGG"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                ' The serial reply must begin with "YGG:" at position 1; leading noise or a reply
                ' shorter than four characters gives a different Mid result and therefore "".
                If Mid(ReplyGroup, 1, 4) = "YGG" & ":" Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    ' Serial replies are checked for a CRLF after the colon instead of the "*!"
                    ' used on the network path.
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, 3)
                        ReplyGroupV1 = "YGG" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdYGG = ReplyGroupV1
            End If
        End If

        Exit Function

ErrorHandler:
        ' Any runtime error in the body, for example one raised inside WriteSerial or ReadSerial,
        ' lands here and returns "".
        cmdYGG = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only write of the YGG setting: strConfig is left-padded to three characters, so "5"
    ''' is sent as "YGG005" and "1234" as "YGG234", because Right keeps only the last three. Returns
    ''' "YGGWOK" only for a reply that starts with exactly "YGG:&gt;*!" + CRLF, "YGGWKO" for any
    ''' other reply, and "" when nothing was read or an error occurred.
    ''' </summary>
    Private Function cmdYGGWOLD(ByVal strConfig As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String

        TxMessage = ""
        cmdYGGWOLD = ""
        TxMessage = CharUsedForComm & ">" & "YGG" & Microsoft.VisualBasic.Right("000" & strConfig, 3)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            ' The nine characters compared are Y, G, G, colon, ">", "*", "!", CR and LF, so any
            ' text ahead of the acknowledgement turns the result into YGGWKO.
            If Mid(ReplyGroup, 1, 9) = "YGG" & ":" & ">" & "*!" & vbCrLf Then
                cmdYGGWOLD = "YGGWOK"
            Else
                cmdYGGWOLD = "YGGWKO"
            End If
            RxMessage = ""
        End If
        Exit Function

ErrorHandler:
        cmdYGGWOLD = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the YGG setting over either link with the same three-character padding as cmdYGGWOLD.
    ''' On the network path the acknowledgement only has to appear somewhere in the reply as "C*SNG"
    ''' + destination + "YGG:&gt;*!", while on the serial path it must open the reply.
    ''' </summary>
    Private Function cmdYGGW(ByVal strConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdYGGW = ""
            ' With strConfig "7" the frame is "C*SNG" + destination + CharUsedForComm +
            ' ">YGG007*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">" & "YGG" & Microsoft.VisualBasic.Right("000" & strConfig, 3) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                ' InStr matches anywhere in the reply, so unlike the serial check this one
                ' tolerates text before or after the acknowledgement.
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "YGG" & ":" & ">" & "*!", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "YGGWOK"
                Else
                    ReplyGroupV1 = "YGGWKO"
                End If
                RxMessage = ""
                cmdYGGW = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdYGGW = ""
            ' The serial write frame carries no "*!", yet the acknowledgement checked below ends
            ' with "*!" + CRLF, which is why that pair is the end marker given to ReadSerial.
            TxMessage = CharUsedForComm & ">" & "YGG" & Microsoft.VisualBasic.Right("000" & strConfig, 3)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 9) = "YGG" & ":" & ">" & "*!" & vbCrLf Then
                    ReplyGroupV1 = "YGGWOK"
                Else
                    ReplyGroupV1 = "YGGWKO"
                End If
                RxMessage = ""
                cmdYGGW = ReplyGroupV1
            End If
        End If
        Exit Function
ErrorHandler:
        cmdYGGW = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Serial-only request made of "=", "RCR" and the count left-padded to six characters: "42"
    ''' becomes "000042", and a longer string keeps only its last six characters. The
    ''' acknowledgement uses the tag "RC", not "RCR": the reply must begin with the eight characters
    ''' "RC:=*!" + CRLF to give "RCROK"; anything else gives "RCRKO", and a failed read or error
    ''' gives "".
    ''' </summary>
    Private Function cmdRCROLD(ByVal strNumRecoverReadings As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String

        TxMessage = ""
        cmdRCROLD = ""
        TxMessage = CharUsedForComm & "=" & "RCR" & Microsoft.VisualBasic.Right("000000" & strNumRecoverReadings, 6)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 8) = "RC" & ":" & "=" & "*!" & vbCrLf Then
                cmdRCROLD = "RCROK"
            Else
                cmdRCROLD = "RCRKO"
            End If
            RxMessage = ""
        End If
        Exit Function

ErrorHandler:
        cmdRCROLD = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Same RCR request over either link; the network acknowledgement is "C*SNG" + destination +
    ''' "RC:=*!" found anywhere in the reply, the serial one is the eight-character "RC:=*!" + CRLF
    ''' at its start.
    ''' </summary>
    Private Function cmdRCR(ByVal strNumRecoverReadings As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdRCR = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=" & "RCR" & Microsoft.VisualBasic.Right("000000" & strNumRecoverReadings, 6) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                ' The acknowledgement tag is "RC" although the request tag is "RCR"; this string
                ' and the one in the serial branch must both follow whatever tag the device
                ' echoes.
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "RC" & ":" & "=" & "*!", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "RCROK"
                Else
                    ReplyGroupV1 = "RCRKO"
                End If
                RxMessage = ""
                cmdRCR = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdRCR = ""
            TxMessage = CharUsedForComm & "=" & "RCR" & Microsoft.VisualBasic.Right("000000" & strNumRecoverReadings, 6)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 8) = "RC" & ":" & "=" & "*!" & vbCrLf Then
                    ReplyGroupV1 = "RCROK"
                Else
                    ReplyGroupV1 = "RCRKO"
                End If
                RxMessage = ""
                cmdRCR = ReplyGroupV1
            End If
        End If

        Exit Function

ErrorHandler:
        cmdRCR = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Serial-only reboot request; unlike the other commands it passes TAGSIZE as ReadSerial's
    ''' third argument and "=*!", with no CRLF, as the end string. It returns "REBOOTOK" only if the
    ''' reply contains "REBOOT:System=*!" anywhere, "REBOOTKO" otherwise, and "" on a failed read or
    ''' error.
    ''' </summary>
    Private Function cmdREBOOTOLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim strEndString As String

        Dim IndexState As Boolean

        cmdREBOOTOLD = ""

        IndexState = False

        strEndString = ""
        TxMessage = ""
        cmdREBOOTOLD = ""
        TxMessage = CharUsedForComm & "=" & "REBOOT"
        ' The end marker "=*!" matches the tail of the expected "REBOOT:System=*!" reply rather
        ' than the "*!" + CRLF used by the other commands.
        strEndString = "=" & "*!"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, TAGSIZE, strEndString) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage

            IndexState = False

            If InStr(ReplyGroup, "REBOOT" & ":" & "System" & "=" & "*!", CompareMethod.Binary) > 0 Then
                cmdREBOOTOLD = "REBOOTOK"
            Else
                cmdREBOOTOLD = "REBOOTKO"
            End If

            RxMessage = ""

        End If
        Exit Function

ErrorHandler:
        cmdREBOOTOLD = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Reboot request over either link. It first works out the value to pass as ReadSerial's third
    ''' argument, then sends "=REBOOT" and treats any reply containing the tag and a colon as
    ''' success, a looser test than cmdREBOOTOLD applies.
    ''' </summary>
    Private Function cmdREBOOT(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim strEndString As String

        Dim IndexState As Boolean
        Dim ReplyGroupV1 As String
        Dim TemporaryRxTmOut As Integer

        IndexState = False
        strEndString = ""

        ' TemporaryRxTmOut ends up as the larger of the link's configured value and TAGSIZE:
        ' privTCPIPNetworkRxTimeOut on the network path, RxTimeOut otherwise. When the configured
        ' value is below TAGSIZE, TAGSIZE is used, so the argument never drops below TAGSIZE; the
        ' starting 1 is overwritten in every branch.
        TemporaryRxTmOut = 1
        If CallingFormName = "TCPIP" Then
            If privTCPIPNetworkRxTimeOut < TAGSIZE Then
                TemporaryRxTmOut = TAGSIZE
            Else
                TemporaryRxTmOut = privTCPIPNetworkRxTimeOut
            End If
        Else
            If RxTimeOut < TAGSIZE Then
                TemporaryRxTmOut = TAGSIZE
            Else
                TemporaryRxTmOut = RxTimeOut
            End If
        End If

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdREBOOT = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=" & "REBOOT" & "*!"
            strEndString = "=" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            ' The receiver thread still gets "*!" + CRLF while ReadSerial below gets "=*!"; among
            ' the network commands in this file, only this one hands the two calls different end
            ' markers.
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, TemporaryRxTmOut, strEndString) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                IndexState = False
                ' Success needs only "C*SNG" + destination + "REBOOT:" somewhere in the reply;
                ' nothing after the colon is examined.
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "REBOOT" & ":", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "REBOOTOK"
                Else
                    ReplyGroupV1 = "REBOOTKO"
                End If
                RxMessage = ""
                cmdREBOOT = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdREBOOT = ""
            TxMessage = CharUsedForComm & "=" & "REBOOT"
            strEndString = "=" & "*!"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, TemporaryRxTmOut, strEndString) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                IndexState = False
                ' The serial test likewise accepts "REBOOT:" anywhere in the reply, not only at
                ' its start.
                If InStr(ReplyGroup, "REBOOT" & ":", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "REBOOTOK"
                Else
                    ReplyGroupV1 = "REBOOTKO"
                End If
                RxMessage = ""
                cmdREBOOT = ReplyGroupV1
            End If
        End If

        Exit Function

ErrorHandler:
        cmdREBOOT = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the USM value as the four characters after the first colon and converts them with
    ''' CInt, so "USM:0012..." gives "USM,12" with leading zeros dropped, unlike YGG, which keeps
    ''' them. Non-numeric characters in those four make CInt raise, and the error handler turns that
    ''' into "".
    ''' </summary>
    Private Function cmdUSM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdUSM = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<USM" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "USM" & ":", CompareMethod.Binary) > 0 Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    ' The network branch of USM searches for CRLF after the colon, not for "*!" as
                    ' the network branch of cmdYGG does.
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, 4)
                        ReplyGroupV1 = "USM" & "," & CInt(strFirstNumberPart)
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdUSM = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdUSM = ""
            TxMessage = CharUsedForComm & "<USM"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 4) = "USM" & ":" Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, 4)
                        ' CInt normalises the number, so "0012" and "012 " style padding both come
                        ' back without leading zeros; the caller never sees the raw four
                        ' characters.
                        ReplyGroupV1 = "USM" & "," & CInt(strFirstNumberPart)
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdUSM = ReplyGroupV1
            End If
        End If
        Exit Function
ErrorHandler:
        cmdUSM = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only USM read that takes three characters instead of four, e.g. "USM:045*!" + CRLF
    ''' gives "USM,45". Its width pairs with cmdUSMWOLD, which pads to three digits, just as the
    ''' four characters of cmdUSM pair with the four-digit padding of cmdUSMW.
    ''' </summary>
    Private Function cmdUSMOLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        TxMessage = ""
        cmdUSMOLD = ""
        TxMessage = CharUsedForComm & "<USM"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage

            If Mid(ReplyGroup, 1, 4) = "USM" & ":" Then
                PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                If PositionFirstDuePuntiThird > 0 Then
                    strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, 3)
                    ReplyGroupV1 = "USM" & "," & CInt(strFirstNumberPart)
                Else
                    ReplyGroupV1 = ""
                End If
            Else
                ReplyGroupV1 = ""
            End If

            RxMessage = ""
            cmdUSMOLD = ReplyGroupV1
        End If
        Exit Function
ErrorHandler:
        cmdUSMOLD = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Writes USM with strConfig left-padded to four characters ("7" becomes "0007", "12345"
    ''' becomes "2345"), matching the four-character read in cmdUSM; the "USM:&gt;*!"
    ''' acknowledgement is checked the same way as in cmdYGGW.
    ''' </summary>
    Private Function cmdUSMW(ByVal strConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdUSMW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">" & "USM" & Microsoft.VisualBasic.Right("0000" & strConfig, 4) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "USM" & ":" & ">" & "*!", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "USMWOK"
                Else
                    ReplyGroupV1 = "USMWKO"
                End If
                RxMessage = ""
                cmdUSMW = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdUSMW = ""
            TxMessage = CharUsedForComm & ">" & "USM" & Microsoft.VisualBasic.Right("0000" & strConfig, 4)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 9) = "USM" & ":" & ">" & "*!" & vbCrLf Then
                    ReplyGroupV1 = "USMWOK"
                Else
                    ReplyGroupV1 = "USMWKO"
                End If
                RxMessage = ""
                cmdUSMW = ReplyGroupV1
            End If
        End If
        Exit Function
ErrorHandler:
        cmdUSMW = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only USM write padded to three characters, otherwise the same shape as cmdYGGWOLD,
    ''' with "USMWOK", "USMWKO" or "" as results.
    ''' </summary>
    Private Function cmdUSMWOLD(ByVal strConfig As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler
        Dim ReplyGroup As String

        TxMessage = ""
        cmdUSMWOLD = ""
        TxMessage = CharUsedForComm & ">" & "USM" & Microsoft.VisualBasic.Right("000" & strConfig, 3)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 9) = "USM" & ":" & ">" & "*!" & vbCrLf Then
                cmdUSMWOLD = "USMWOK"
            Else
                cmdUSMWOLD = "USMWKO"
            End If
            RxMessage = ""
        End If
        Exit Function
ErrorHandler:
        cmdUSMWOLD = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only read of a variable-length SCS value. Mid takes (CR position − colon position −
    ''' 4) characters from just after the colon, so the slice ends three characters before CR,
    ''' leaving out "*!" and the one character ahead of it. Example: "SCS:", then "ABCD", one more
    ''' character, "*!" and CRLF puts the colon at 4 and CR at 12, so 12 − 4 − 4 = 4 characters,
    ''' "ABCD", are taken and the result is "SCS,ABCD".
    ''' </summary>
    Private Function cmdSCSOLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        TxMessage = ""
        cmdSCSOLD = ""
        TxMessage = CharUsedForComm & "<SCS"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 4) = "SCS" & ":" Then
                PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                If PositionFirstDuePuntiThird > 0 Then
                    ' A reply with too little after the colon makes the length negative: "SCS:*!"
                    ' + CRLF gives 7 − 4 − 4 = −1, Mid raises on a negative length, and the error
                    ' handler returns "" rather than "SCS,".
                    strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, PositionFirstDuePuntiThird - PositionSecondDuePunti - 4)
                    ReplyGroupV1 = "SCS" & "," & strFirstNumberPart
                Else
                    ReplyGroupV1 = ""
                End If
            Else
                ReplyGroupV1 = ""
            End If
            RxMessage = ""
            cmdSCSOLD = ReplyGroupV1
        End If
        Exit Function

ErrorHandler:
        cmdSCSOLD = ""
        Exit Function

    End Function

    ''' <summary>
    ''' SCS read over either link. The network branch measures up to "*!" and subtracts 2, the
    ''' serial branch measures up to CRLF and subtracts 4; in both the last character taken sits two
    ''' positions before "*", so both drop the same single character ahead of "*!".
    ''' </summary>
    Private Function cmdSCS(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************

            TxMessage = ""
            cmdSCS = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<SCS" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "SCS" & ":", CompareMethod.Binary) > 0 Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, "*!", CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        ' With "*!" at position P the slice runs from colon + 1 through P − 2;
                        ' "*!" directly after the colon gives length −1 and, through the error
                        ' handler, "", while one character between them gives length 0 and "SCS,".
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, PositionFirstDuePuntiThird - PositionSecondDuePunti - 2)
                        ReplyGroupV1 = "SCS" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdSCS = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdSCS = ""
            TxMessage = CharUsedForComm & "<SCS"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 4) = "SCS" & ":" Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, PositionFirstDuePuntiThird - PositionSecondDuePunti - 4)
                        ReplyGroupV1 = "SCS" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdSCS = ReplyGroupV1
            End If
        End If

        Exit Function

ErrorHandler:
        cmdSCS = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only SCS write; strCausals is appended as given, with no padding or length check, and
    ''' the reply must begin with "SCS:&gt;*!" + CRLF for "SCSWOK", otherwise "SCSWKO", or "" on a
    ''' failed read or error.
    ''' </summary>
    Private Function cmdSCSWOLD(ByVal strCausals As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        TxMessage = ""
        cmdSCSWOLD = ""
        TxMessage = CharUsedForComm & ">" & "SCS" & strCausals
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 9) = "SCS" & ":" & ">" & "*!" & vbCrLf Then
                ReplyGroupV1 = "SCSWOK"
            Else
                ReplyGroupV1 = "SCSWKO"
            End If

            RxMessage = ""
            cmdSCSWOLD = ReplyGroupV1
        End If
        Exit Function
ErrorHandler:
        cmdSCSWOLD = ""
        Exit Function
    End Function

    ''' <summary>
    ''' SCS write over either link; strCausals is appended unchanged and the acknowledgement is
    ''' checked as in cmdYGGW: anywhere in the network reply, at the very start of the serial one.
    ''' </summary>
    Private Function cmdSCSW(ByVal strCausals As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdSCSW = ""
            TxMessage = CharUsedForComm & ">" & "SCS" & strCausals
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">" & "SCS" & strCausals & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "SCS" & ":" & ">" & "*!", CompareMethod.Binary) > 0 Then
                    ReplyGroupV1 = "SCSWOK"
                Else
                    ReplyGroupV1 = "SCSWKO"
                End If
                RxMessage = ""
                cmdSCSW = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdSCSW = ""
            TxMessage = CharUsedForComm & ">" & "SCS" & strCausals
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 9) = "SCS" & ":" & ">" & "*!" & vbCrLf Then
                    ReplyGroupV1 = "SCSWOK"
                Else
                    ReplyGroupV1 = "SCSWKO"
                End If
                RxMessage = ""
                cmdSCSW = ReplyGroupV1
            End If
        End If

        Exit Function
ErrorHandler:
        cmdSCSW = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only read of a tag value: exactly TAGSIZE characters after the colon are returned, so
    ''' a reply "NTG:" + value + "*!" + CRLF gives "NTG," followed by the first TAGSIZE characters
    ''' after the colon. A CRLF must follow the colon somewhere, but its position does not limit the
    ''' slice.
    ''' </summary>
    Private Function cmdNTGOLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        TxMessage = ""
        cmdNTGOLD = ""
        TxMessage = CharUsedForComm & "<NTG"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 4) = "NTG" & ":" Then
                PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                If PositionFirstDuePuntiThird > 0 Then
                    strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, TAGSIZE)
                    ReplyGroupV1 = "NTG" & "," & strFirstNumberPart
                Else
                    ReplyGroupV1 = ""
                End If
            Else
                ReplyGroupV1 = ""
            End If
            RxMessage = ""
            cmdNTGOLD = ReplyGroupV1
        End If
        Exit Function

ErrorHandler:
        cmdNTGOLD = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Same TAGSIZE-wide tag read over either link; unlike cmdYGG and cmdSCS, the network branch
    ''' here also searches for CRLF rather than "*!" after the first colon.
    ''' </summary>
    Private Function cmdNTG(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandler

        Dim PositionFirstDuePuntiThird As Integer
        Dim PositionSecondDuePunti As Integer
        Dim strFirstNumberPart As String
        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        If CallingFormName = "TCPIP" Then
            ' E' UNA CHIAMATA VIA ETHERNET
            ' *********************************************************************************************************************
            TxMessage = ""
            cmdNTG = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<NTG" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim Tr_ric As New Threading.Thread(AddressOf ricevi)
            Tr_ric.Start("*!" & vbCrLf)
            Do While RxON = True
                Application.DoEvents()
                Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If InStr(ReplyGroup, "C*SNG" & DeviceDestination & "NTG" & ":", CompareMethod.Binary) > 0 Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, TAGSIZE)
                        ReplyGroupV1 = "NTG" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdNTG = ReplyGroupV1
            End If
        Else
            ' *********************************************************************************************************************
            ' *********************************************************************************************************************
            ' E' UNA CHIAMATA IN SERIALE AL TENTATA VIA MODEM
            TxMessage = ""
            cmdNTG = ""
            TxMessage = CharUsedForComm & "<NTG"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            Else
                ReplyGroup = RxMessage
                If Mid(ReplyGroup, 1, 4) = "NTG" & ":" Then
                    PositionSecondDuePunti = InStr(ReplyGroup, ":", CompareMethod.Binary)
                    PositionFirstDuePuntiThird = InStr(PositionSecondDuePunti + 1, ReplyGroup, vbCrLf, CompareMethod.Binary)
                    If PositionFirstDuePuntiThird > 0 Then
                        strFirstNumberPart = Mid(ReplyGroup, PositionSecondDuePunti + 1, TAGSIZE)
                        ReplyGroupV1 = "NTG" & "," & strFirstNumberPart
                    Else
                        ReplyGroupV1 = ""
                    End If
                Else
                    ReplyGroupV1 = ""
                End If
                RxMessage = ""
                cmdNTG = ReplyGroupV1
            End If
        End If

        Exit Function

ErrorHandler:
        cmdNTG = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only tag write: strTag is appended to "&gt;NTG" as given, with none of the padding
    ''' applied to YGG and USM values, and "NTGWOK" needs the reply to begin with "NTG:&gt;*!" +
    ''' CRLF.
    ''' </summary>
    Private Function cmdNTGWOLD(ByVal strTag As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorHandler

        Dim ReplyGroup As String
        Dim ReplyGroupV1 As String

        TxMessage = ""
        cmdNTGWOLD = ""
        TxMessage = CharUsedForComm & ">" & "NTG" & strTag
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        Else
            ReplyGroup = RxMessage
            If Mid(ReplyGroup, 1, 9) = "NTG" & ":" & ">" & "*!" & vbCrLf Then
                ReplyGroupV1 = "NTGWOK"
            Else
                ReplyGroupV1 = "NTGWKO"
            End If
            RxMessage = ""
            cmdNTGWOLD = ReplyGroupV1
        End If
        Exit Function

ErrorHandler:
        cmdNTGWOLD = ""
        Exit Function
    End Function

End Class
