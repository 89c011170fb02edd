' Drives a line-based command protocol with a remote instrument: each private routine writes one
' command frame (CharUsedForComm, a direction mark and a verb such as <AAL, >VRA, =BTRRD or <EXT)
' into TxMessage or TxMessageOUT, transmits it with WriteSerial or WriteModemGSM, reads the reply
' into RxMessage or RxMessageOUT and reduces it to a short result string. Read routines return the
' verb, a comma and the reply payload; write and execute routines return the verb followed by OK
' or KO, and each routine clears the receive buffer it parsed. When CallingFormName is "TCPIP" the
' frame is wrapped as "C*SNG", the destination, the command and "*!". In that case RxON is raised,
' a thread running ricevi gets the "*!" CR/LF terminator, and the caller pumps Windows messages in
' 200 ms sleeps until RxON drops before calling ReadSerial. Routines that leave early on a failed
' read return Nothing unless their result was set to an empty string first.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class NaNoProtocol : Implements clsNaNo.NaNoProtocol._NaNoProtocol

    'Internal Fields

#Region "COSTANTS"

#End Region

    ' Inizio del listing dei comandi

#Region "Routines Private"

    ''' <summary>
    ''' Reads the AAL block over the GSM modem path and returns "AAL," plus the payload, or an empty
    ''' string when the reply header or its CR/LF is missing. A scheduled call may retry, while an
    ''' interactive call makes a single attempt and returns Nothing if that read fails.
    ''' </summary>
    Private Function cmdAALRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String

        Dim strDataOUT As String
        Dim longLoopCount As Long
        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String
        Dim intTimeWaitAnswer As Integer

        ' Scheduled calls pass ReadModemGSM a wait of 6 instead of 3, giving unattended polling a
        ' longer window on each attempt.
        If FromScheduling = True Then
            intTimeWaitAnswer = 6
        Else
            intTimeWaitAnswer = 3
        End If

        ' One counter covers both failed reads and replies without the echoed "<AAL" header, so a
        ' scheduled call makes at most six transmissions before giving up.
        longLoopCount = 0
        Do
            TxMessageOUT = ""
            strDataOUT = ""
            'Format the string to be transmitted
            TxMessageOUT = CharUsedForComm & "<AAL"

            'Transmit the string
            WriteModemGSM(TxMessageOUT & vbCr & vbLf, CallingFormName)
            'Read the serial Port
            If ReadModemGSM(intTimeWaitAnswer, , CallingFormName, , "*!" & vbCr & vbLf) = False Then
                ' An interactive caller does not retry: a failed read ends the function with its
                ' result unassigned.
                If FromScheduling = False Then
                    Exit Function
                Else
                    longLoopCount = longLoopCount + 1
                    ' On the sixth failure the function returns directly instead of leaving the
                    ' loop, so nothing is parsed and the result stays Nothing.
                    If longLoopCount >= 6 Then
                        Exit Function
                    Else
                        ' Clears any partial reply so the next attempt starts from an empty
                        ' buffer, then jumps to the loop end to resend.
                        RxMessageOUT = ""
                        GoTo Salta
                    End If
                End If
            End If

            If FromScheduling = True Then
                ' A successful read can still hold text before the reply, so the scheduled path
                ' searches for the echoed header anywhere in the buffer and drops everything in
                ' front of it; for example, two stray characters followed by the header leave only
                ' the text from the header on.
                If InStr(1, RxMessageOUT, CharUsedForComm & "<AAL", CompareMethod.Binary) > 0 Then
                    'Find the first OK
                    RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<AAL", CompareMethod.Binary))
                    Exit Do
                Else
                    ' The sixth reply without a header leaves the loop with that reply still in
                    ' RxMessageOUT, which then fails the header test below and yields an empty
                    ' string.
                    longLoopCount = longLoopCount + 1
                    If longLoopCount >= 6 Then
                        Exit Do
                    End If
                End If
            Else
                ' An interactive call parses the first reply as received, without searching for
                ' the header.
                Exit Do
            End If
' Target for failed scheduled reads, so control goes straight to Loop and the command is sent
' again.
Salta:
        Loop

        Dim strMsg As String
        strMsg = RxMessageOUT
        ' Only the first five characters are compared, so the header test can match only when
        ' CharUsedForComm plus "<AAL" is five characters long and the reply starts with it.
        Select Case Mid(strMsg, 1, 5)
            Case CharUsedForComm & "<AAL"
                'Try to find the first CR/LF
                intStartFrom = TAGSIZE
                ' The payload runs from the character after position TAGSIZE up to the first CR/LF
                ' after it; with a TAGSIZE of 5 and a reply made of the five-character header,
                ' "123" and CR/LF, the CR/LF is at 9, so 9 - 5 - 1 = 3 characters, "123", are
                ' taken.
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt - intStartFrom - 1
                    strReceivedData = Mid(strMsg, intStartFrom + 1, intNumOfChars)

                    cmdAALRemote = "AAL," & strReceivedData
                Else
                    cmdAALRemote = ""
                End If
            Case Else
                cmdAALRemote = ""
        End Select

        ' Clearing RxMessageOUT keeps the next modem read from seeing this reply.
        RxMessageOUT = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Writes the four AAL fields over the serial path, joined as given with no padding or
    ''' separators. Returns "AALWOK" only when the reply begins with "AAL:&gt;*!" CR/LF; any other
    ''' reply gives "AALWKO", and a failed read leaves the result Nothing.
    ''' </summary>
    Private Function cmdAALWOLD(ByVal strAAl01 As String, ByVal strAAl02 As String, ByVal strAAl03 As String, ByVal strAAl04 As String, Optional ByVal CallingFormName As String = "") As String

        ' TxMessage is filled before WriteSerial, which receives only the form name.
        TxMessage = ""
        Dim strDataOUT As String
        strDataOUT = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & ">AAL" & strAAl01 & strAAl02 & strAAl03 & strAAl04
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        ' The nine-character window is exactly "AAL:>*!" plus CR and LF, so any text before the
        ' acknowledgement makes the check fail.
        Select Case Mid(strMsg, 1, 9)
            Case "AAL:>*!" & vbCr & vbLf
                cmdAALWOLD = "AALWOK"
            Case Else
                cmdAALWOLD = "AALWKO"
        End Select

        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Same AAL write as cmdAALWOLD, plus a TCPIP branch that addresses the frame to
    ''' DeviceDestination and accepts the acknowledgement anywhere in the reply.
    ''' </summary>
    Private Function cmdAALW(ByVal strAAl01 As String, ByVal strAAl02 As String, ByVal strAAl03 As String, ByVal strAAl04 As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' Only the exact string "TCPIP" selects the routed framing; any other value, including the
        ' empty default, uses the bare serial frame.
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Dim strDataOUT As String
            strDataOUT = ""
            'Format the string to be transmitted
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">AAL" & strAAl01 & strAAl02 & strAAl03 & strAAl04 & "*!"
            'Transmit the string
            RxON = True
            ' RxON is set True before transmitting, and the wait loop below spins until RxON turns
            ' False.
            WriteSerial(CallingFormName)
            'Read the serial Port
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            ' The receiving thread is handed the "*!" CR/LF terminator that ends each reply frame.
            t.Start("*!" & vbCr & vbLf)
            ' DoEvents keeps the form responsive during the wait, and the 200 ms sleep limits how
            ' often the flag is polled.
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While
            ' ReadSerial still runs after the wait and decides whether parsing happens; the reply
            ' it leaves in RxMessage is what gets checked.
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            Dim strMsg As String
            strMsg = RxMessage
            ' In the routed reply the acknowledgement follows "C*SNG" and the destination; InStr
            ' accepts it at any position, so leading characters do not cause "AALWKO".
            If InStr(strMsg, "C*SNG" & DeviceDestination & "AAL:>*!", CompareMethod.Binary) > 0 Then
                cmdAALW = "AALWOK"
            Else
                cmdAALW = "AALWKO"
            End If

            RxMessage = ""
        Else
            TxMessage = ""
            Dim strDataOUT As String
            strDataOUT = ""
            'Format the string to be transmitted
            TxMessage = CharUsedForComm & ">AAL" & strAAl01 & strAAl02 & strAAl03 & strAAl04
            'Transmit the string
            WriteSerial(CallingFormName)
            'Read the serial Port
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            Dim strMsg As String
            strMsg = RxMessage
            Select Case Mid(strMsg, 1, 9)
                Case "AAL:>*!" & vbCr & vbLf
                    cmdAALW = "AALWOK"
                Case Else
                    cmdAALW = "AALWKO"
            End Select

            RxMessage = ""
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Writes the four AAL fields through the GSM modem. Returns "AALWOK" only when the reply
    ''' starts with the echoed "&gt;AAL" header, holds two CR/LF pairs and contains "AAL:Updated";
    ''' every other reply gives an empty string rather than "AALWKO", and a failed read leaves
    ''' Nothing.
    ''' </summary>
    Private Function cmdAALWRemote(ByVal strAAl01 As String, ByVal strAAl02 As String, ByVal strAAl03 As String, ByVal strAAl04 As String, Optional ByVal CallingFormName As String = "") As String

        TxMessageOUT = ""
        Dim strDataOUT As String
        strDataOUT = ""

        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String

        Dim strMsg As String

        'Format the string to be transmitted
        TxMessageOUT = CharUsedForComm & ">AAL" & strAAl01 & strAAl02 & strAAl03 & strAAl04
        'Transmit the string
        WriteModemGSM(TxMessageOUT & vbCr & vbLf, CallingFormName)
        'Read the serial Port
        If ReadModemGSM(3, , CallingFormName, , "*!" & vbCr & vbLf) = False Then

            Exit Function
        End If

        strMsg = RxMessageOUT
        ' As in cmdAALRemote, the five-character window can match only when CharUsedForComm plus
        ' ">AAL" is five characters long.
        Select Case Mid(strMsg, 1, 5)
            Case CharUsedForComm & ">AAL"
                'Try to find the first CR/LF
                intStartFrom = InStr(1, strMsg, vbCr & vbLf, CompareMethod.Binary)
                If (intStartFrom > 0) Then
                    'Try to find the second CR/LF

                    intEndAt = (InStr(intStartFrom + 2, strMsg, vbCr & vbLf, CompareMethod.Binary))
                    If (intEndAt > 0) Then

                        strReceivedData = Mid(strMsg, intStartFrom + 6)
                        ' Success rests on "AAL:Updated" appearing anywhere in the reply once both
                        ' CR/LF pairs were found.
                        If InStr(strMsg, "AAL:Updated", CompareMethod.Binary) > 0 Then
                            cmdAALWRemote = "AALWOK"
                        Else
                            cmdAALWRemote = ""
                        End If
                    Else
                        cmdAALWRemote = ""
                    End If
                Else
                    cmdAALWRemote = ""
                End If
            Case Else
                cmdAALWRemote = ""
        End Select
        RxMessageOUT = ""

        Exit Function

    End Function


    ''' <summary>
    ''' Reads the VRA block over serial and returns "VRA," plus everything after the reply's first
    ''' colon, or an empty string when the reply does not begin with "VRA:" or has no CR/LF after
    ''' the colon.
    ''' </summary>
    Private Function cmdVRAOLD(Optional ByVal CallingFormName As String = "") As String

        TxMessage = ""

        'Format the string to be transmitted
        TxMessage = CharUsedForComm & "<VRA"
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String
        Dim strMsg As String

        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 4)
            Case "VRA:"
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt
                    ' The CR/LF only gates the result: Mid without a length keeps everything after
                    ' the colon, the CR/LF and trailing frame characters included.
                    strReceivedData = Mid(strMsg, intStartFrom + 1)

                    cmdVRAOLD = "VRA," & strReceivedData
                Else
                    cmdVRAOLD = ""
                End If
            Case Else
                cmdVRAOLD = ""
        End Select
        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Reads the VRA block over serial or routed TCPIP and returns "VRA," plus everything after the
    ''' first colon, or an empty string when the tag or a following CR/LF is missing.
    ''' </summary>
    Private Function cmdVRA(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String
        Dim strMsg As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            'Format the string to be transmitted
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<VRA*!"
            'Transmit the string
            RxON = True
            WriteSerial(CallingFormName)
            'Read the serial Port
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCr & vbLf)
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If
            strMsg = RxMessage
            ' In the routed reply the tag sits after "C*SNG" and the destination, but the payload
            ' still starts after the first colon found anywhere in the reply.
            If InStr(strMsg, "C*SNG" & DeviceDestination & "VRA:", CompareMethod.Binary) > 0 Then
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt
                    strReceivedData = Mid(strMsg, intStartFrom + 1)

                    cmdVRA = "VRA," & strReceivedData
                Else
                    cmdVRA = ""
                End If
            Else
                cmdVRA = ""
            End If
            RxMessage = ""
        Else
            TxMessage = ""
            'Format the string to be transmitted
            TxMessage = CharUsedForComm & "<VRA"
            'Transmit the string
            WriteSerial(CallingFormName)
            'Read the serial Port
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            strMsg = RxMessage
            ' Serial replies must start with "VRA:", so here the colon is always at position 4.
            Select Case Mid(strMsg, 1, 4)
                Case "VRA:"
                    'Try to find the first CR/LF
                    intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                    intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                    If (intEndAt > 0) Then
                        intNumOfChars = intEndAt
                        strReceivedData = Mid(strMsg, intStartFrom + 1)

                        cmdVRA = "VRA," & strReceivedData
                    Else
                        cmdVRA = ""
                    End If
                Case Else
                    cmdVRA = ""
            End Select
            RxMessage = ""
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Writes three VRA fields over serial, each trimmed and padded with NUL characters to exactly
    ''' 160, so the frame body is always 480 characters; "12" becomes "12" and 158 NULs, and a
    ''' 170-character field is cut to its first 160.
    ''' </summary>
    Private Function cmdVRAWOLD(ByVal strBattery As String, ByVal strAAl02 As String, ByVal strAAl03 As String, Optional ByVal CallingFormName As String = "") As String

        Dim strDataOUT As String
        Dim longLoopCount As Long
        strDataOUT = ""
        ' Builds 160 NULs, enough to fill a field even when trimming leaves it empty.
        For longLoopCount = 1 To 160
            strDataOUT = strDataOUT & vbNullChar
        Next
        strBattery = Left$(Trim$(strBattery) & strDataOUT, 160)
        strAAl02 = Left$(Trim$(strAAl02) & strDataOUT, 160)
        strAAl03 = Left$(Trim$(strAAl03) & strDataOUT, 160)

        TxMessage = ""
        strDataOUT = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & ">VRA" & strBattery & strAAl02 & strAAl03
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        ' Returns "VRAWOK" only when the reply begins with the nine characters "VRA:>*!" CR/LF.
        Select Case Mid(strMsg, 1, 9)
            Case "VRA:>*!" & vbCr & vbLf
                cmdVRAWOLD = "VRAWOK"
            Case Else
                cmdVRAWOLD = "VRAWKO"
        End Select

        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Writes three VRA fields, each trimmed and padded to exactly 160 characters. Routed TCPIP
    ''' calls always pad with tabs, while serial calls choose tabs or NULs by comparing the device
    ''' firmware number with CnstIntFwNewVersion.
    ''' </summary>
    Private Function cmdVRAW(ByVal strBattery As String, ByVal strAAl02 As String, ByVal strAAl03 As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim strDataOUT As String
        Dim longLoopCount As Long
        Dim strCheckedFw As String = ""
        Dim intTempLen1 As Integer = 0
        ' TCPIP skips the firmware lookup and always uses tab padding.
        If CallingFormName = "TCPIP" Then
            strDataOUT = ""
            For longLoopCount = 1 To 160
                strDataOUT = strDataOUT & vbTab
            Next
        Else
            ' Set first so each early exit in the firmware parse below returns an empty string.
            cmdVRAW = ""
            ' With no cached firmware string the device is queried through cmdVER; a cached
            ' privDeviceFw gets " ->" appended so it carries the marker the parse below looks for.
            If privDeviceFw = "" Then
                strCheckedFw = cmdVER(CallingFormName, True)
            Else
                strCheckedFw = privDeviceFw & " ->"
            End If

            If strCheckedFw <> "" Then
                ' The firmware number is the text between the second dot and the " ->" marker,
                ' with dots removed; for "1.2.34 ->" the dots are at 2 and 4 and the marker at 7,
                ' so Mid from 5 for 7 - 4 - 1 = 2 characters gives "34".
                intTempLen1 = InStr(strCheckedFw, ".")
                If intTempLen1 > 0 Then
                    Dim intTempLen As Integer = InStr(intTempLen1 + 1, strCheckedFw, ".")
                    If intTempLen > 0 Then
                        Dim intTempLen2 As Integer = InStr(intTempLen + 1, strCheckedFw, " ->")

                        strCheckedFw = Mid(strCheckedFw, intTempLen + 1, intTempLen2 - intTempLen - 1)
                        strCheckedFw = Replace(strCheckedFw, ".", "")
                    Else
                        ' Fewer than two dots means no version can be read, so nothing is sent and
                        ' the result stays empty.
                        Exit Function
                    End If
                Else
                    Exit Function
                End If
            Else
                Exit Function
            End If
            strDataOUT = ""
            For longLoopCount = 1 To 160
                ' Firmware at or above CnstIntFwNewVersion gets tab padding and older firmware NUL
                ' padding; the text is compared as an integer, so "34" counts as 34.
                If CInt(strCheckedFw) >= CnstIntFwNewVersion Then
                    strDataOUT = strDataOUT & vbTab
                Else
                    strDataOUT = strDataOUT & vbNullChar
                End If
            Next
        End If
        ' Left$ of the trimmed field plus 160 pad characters yields exactly 160 characters
        ' whatever the input length.
        strBattery = Left$(Trim$(strBattery) & strDataOUT, 160)
        strAAl02 = Left$(Trim$(strAAl02) & strDataOUT, 160)
        strAAl03 = Left$(Trim$(strAAl03) & strDataOUT, 160)

        Dim strMsg As String

        ' The two branches differ in routing wrapper and in how the acknowledgement is matched:
        ' anywhere in the routed reply, but as a nine-character prefix "VRA:>*!" CR/LF on serial.
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            strDataOUT = ""
            'Format the string to be transmitted
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">VRA" & strBattery & strAAl02 & strAAl03 & "*!"
            'Transmit the string
            RxON = True
            WriteSerial(CallingFormName)
            'Read the serial Port
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCr & vbLf)
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If
            strMsg = RxMessage
            If InStr(strMsg, "C*SNG" & DeviceDestination & "VRA:>*!", CompareMethod.Binary) > 0 Then
                cmdVRAW = "VRAWOK"
            Else
                cmdVRAW = "VRAWKO"
            End If
            RxMessage = ""
        Else
            TxMessage = ""
            strDataOUT = ""
            'Format the string to be transmitted
            TxMessage = CharUsedForComm & ">VRA" & strBattery & strAAl02 & strAAl03
            'Transmit the string
            WriteSerial(CallingFormName)
            'Read the serial Port
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If


            strMsg = RxMessage
            Select Case Mid(strMsg, 1, 9)
                Case "VRA:>*!" & vbCr & vbLf
                    cmdVRAW = "VRAWOK"
                Case Else
                    cmdVRAW = "VRAWKO"
            End Select

            RxMessage = ""
        End If
        Exit Function

    End Function


    ''' <summary>
    ''' Runs the BTRRD read, whose reply carries the tag "BAT:" rather than the verb; returns
    ''' "BTRRD," plus everything after the first colon when a semicolon follows it, otherwise an
    ''' empty string.
    ''' </summary>
    Private Function cmdBTRRD(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim intStartFrom As Integer
        Dim intEndAt As Integer

        Dim strReceivedData As String
        Dim strMsg As String
        If CallingFormName = "TCPIP" Then


            TxMessage = ""
            'Format the string to be transmitted
            RxON = True
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=BTRRD" & "*!"
            'Transmit the string
            WriteSerial(CallingFormName)

            'Read the serial Port
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCr & vbLf)
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If
            strMsg = RxMessage
            If InStr(strMsg, "C*SNG" & DeviceDestination & "BAT:", CompareMethod.Binary) > 0 Then
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                ' Unlike the other readers here, the reply is validated by a semicolon after the
                ' colon, not by a CR/LF.
                intEndAt = (InStr(intStartFrom + 1, strMsg, ";", CompareMethod.Binary))
                If (intEndAt > 0) Then


                    ' The payload is not cut at the semicolon: all text after the colon, frame end
                    ' included, is returned.
                    strReceivedData = Mid(strMsg, intStartFrom + 1)

                    cmdBTRRD = "BTRRD," & strReceivedData
                Else
                    cmdBTRRD = ""
                End If
            Else
                cmdBTRRD = ""
            End If
            RxMessage = ""
        Else
            TxMessage = ""
            'Format the string to be transmitted
            TxMessage = CharUsedForComm & "=BTRRD"
            'Transmit the string
            WriteSerial(CallingFormName)
            'Read the serial Port
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            strMsg = RxMessage
            Select Case Mid(strMsg, 1, 4)
                Case "BAT:"
                    'Try to find the first CR/LF
                    intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                    intEndAt = (InStr(intStartFrom + 1, strMsg, ";", CompareMethod.Binary))
                    If (intEndAt > 0) Then


                        strReceivedData = Mid(strMsg, intStartFrom + 1)

                        cmdBTRRD = "BTRRD," & strReceivedData
                    Else
                        cmdBTRRD = ""
                    End If
                Case Else
                    cmdBTRRD = ""
            End Select
            RxMessage = ""
        End If

        Exit Function

    End Function


    ''' <summary>
    ''' Reads the LBA block over serial, passing 2 as ReadSerial's third argument where the other
    ''' reads here leave it at its default or use TAGSIZE. Returns "LBA," plus everything after the
    ''' colon, or an empty string when "LBA:" or a later CR/LF is missing.
    ''' </summary>
    Private Function cmdLBA(Optional ByVal CallingFormName As String = "") As String

        TxMessage = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & "<LBA"
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName, 2) = False Then
            Exit Function
        End If

        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String
        Dim strMsg As String

        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 4)
            Case "LBA:"
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt
                    strReceivedData = Mid(strMsg, intStartFrom + 1)


                    cmdLBA = "LBA," & strReceivedData
                Else
                    cmdLBA = ""
                End If
            Case Else
                cmdLBA = ""
        End Select
        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Writes strData unchanged after "&gt;LBA", without trimming or padding, and returns "LBAWOK"
    ''' only for a reply starting with the nine characters "LBA:&gt;*!" CR/LF; otherwise "LBAWKO".
    ''' </summary>
    Private Function cmdLBAW(ByVal strData As String, Optional ByVal CallingFormName As String = "") As String

        TxMessage = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & ">LBA" & strData
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 9)
            Case "LBA:>*!" & vbCr & vbLf
                cmdLBAW = "LBAWOK"
            Case Else
                cmdLBAW = "LBAWKO"
        End Select

        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Sends the =EPERM execute command and returns "EPERMOK" only when the reply begins with the
    ''' five characters "=*!" CR/LF; other replies give "EPERMKO" and a failed read leaves Nothing.
    ''' </summary>
    Private Function cmdEPERM(Optional ByVal CallingFormName As String = "") As String

        TxMessage = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & "=EPERM"
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 5)
            Case "=*!" & vbCr & vbLf
                cmdEPERM = "EPERMOK"
            Case Else
                cmdEPERM = "EPERMKO"
        End Select

        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Same exchange as cmdEPERM with the EPERT verb, giving "EPERTOK" or "EPERTKO".
    ''' </summary>
    Private Function cmdEPERT(Optional ByVal CallingFormName As String = "") As String

        TxMessage = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & "=EPERT"
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 5)
            Case "=*!" & vbCr & vbLf
                cmdEPERT = "EPERTOK"
            Case Else
                cmdEPERT = "EPERTKO"
        End Select

        RxMessage = ""

        Exit Function

    End Function
    ''' <summary>
    ''' Reads the EXT setting over serial; the result is set to an empty string first, so a failed
    ''' read returns empty instead of Nothing.
    ''' </summary>
    Private Function cmdEXTOLD(Optional ByVal CallingFormName As String = "") As String

        cmdEXTOLD = ""
        TxMessage = ""
        'Format the string to be transmitted
        TxMessage = CharUsedForComm & "<EXT"
        'Transmit the string
        WriteSerial(CallingFormName)
        'Read the serial Port
        If ReadSerial(, CallingFormName) = False Then
            Exit Function
        End If

        Dim intStartFrom As Integer
        Dim intEndAt As Integer
        Dim intNumOfChars As Integer
        Dim strReceivedData As String
        Dim strMsg As String

        strMsg = RxMessage
        Select Case Mid(strMsg, 1, 4)
            Case "EXT:"
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt
                    strReceivedData = Mid(strMsg, intStartFrom + 1)
                    ' The last five characters after the colon are dropped and surrounding spaces
                    ' trimmed; with 12 characters after the colon, the first 7 remain before
                    ' trimming.
                    strReceivedData = Mid(strReceivedData, 1, Len(strReceivedData) - 5)
                    cmdEXTOLD = "EXT," & Trim(strReceivedData)
                Else
                    cmdEXTOLD = ""
                End If
            Case Else
                cmdEXTOLD = ""
        End Select
        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Reads the EXT setting over serial or routed TCPIP with the same cut of five trailing
    ''' characters and trim as cmdEXTOLD; the result starts empty so every failure returns an empty
    ''' string.
    ''' </summary>
    Private Function cmdEXT(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        cmdEXT = ""
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            'Format the string to be transmitted
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<EXT" & "*!"
            'Transmit the string

            RxON = True
            WriteSerial(CallingFormName)
            'Read the serial Port
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCr & vbLf)
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While


            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            Dim intStartFrom As Integer
            Dim intEndAt As Integer
            Dim intNumOfChars As Integer
            Dim strReceivedData As String
            Dim strMsg As String


            strMsg = RxMessage
            ' The routed reply is recognised by "C*SNG", the destination and "EXT:" anywhere in
            ' it, and the payload still starts after the first colon of the whole reply.
            If InStr(strMsg, "C*SNG" & DeviceDestination & "EXT:", CompareMethod.Binary) > 0 Then
                'Try to find the first CR/LF
                intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                If (intEndAt > 0) Then
                    intNumOfChars = intEndAt
                    strReceivedData = Mid(strMsg, intStartFrom + 1)
                    strReceivedData = Mid(strReceivedData, 1, Len(strReceivedData) - 5)
                    cmdEXT = "EXT," & Trim(strReceivedData)
                Else
                    cmdEXT = ""
                End If
            Else
                cmdEXT = ""
            End If
            RxMessage = ""
        Else
            TxMessage = ""
            'Format the string to be transmitted
            TxMessage = CharUsedForComm & "<EXT"
            'Transmit the string
            WriteSerial(CallingFormName)
            'Read the serial Port
            If ReadSerial(, CallingFormName) = False Then
                Exit Function
            End If

            Dim intStartFrom As Integer
            Dim intEndAt As Integer
            Dim intNumOfChars As Integer
            Dim strReceivedData As String
            Dim strMsg As String

            strMsg = RxMessage
            Select Case Mid(strMsg, 1, 4)
                Case "EXT:"
                    'Try to find the first CR/LF
                    intStartFrom = (InStr(strMsg, ":", CompareMethod.Binary))
                    intEndAt = (InStr(intStartFrom + 1, strMsg, vbCr & vbLf, CompareMethod.Binary))
                    If (intEndAt > 0) Then
                        intNumOfChars = intEndAt
                        strReceivedData = Mid(strMsg, intStartFrom + 1)
                        strReceivedData = Mid(strReceivedData, 1, Len(strReceivedData) - 5)
                        cmdEXT = "EXT," & Trim(strReceivedData)
                    Else
                        cmdEXT = ""
                    End If
                Case Else
                    cmdEXT = ""
            End Select
            RxMessage = ""
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Writes strIsEnabled after "&gt;EXT" and reads with TAGSIZE and the "*!" CR/LF terminator
    ''' passed to ReadSerial; "EXTWOK" needs "EXT:&gt;*!" CR/LF anywhere in the reply, otherwise
    ''' "EXTWKO".
    ''' </summary>
    Private Function cmdEXTWOLD(ByVal strIsEnabled As String, Optional ByVal CallingFormName As String = "") As String

        Dim IntTotalChars As String
        Dim booIsCheckOK As Boolean
        Dim strExpectedAnswereOnT As String
        Dim strExpectedAnswereOffT As String

        IntTotalChars = ""
        booIsCheckOK = False
        strExpectedAnswereOffT = ""
        strExpectedAnswereOnT = ""
        'Format the string to be transmitted
        TxMessage = ""
        ' Result starts empty so a failed read returns an empty string.
        cmdEXTWOLD = ""

        TxMessage = CharUsedForComm & ">EXT" & strIsEnabled
        strExpectedAnswereOnT = "*!" & vbCr & vbLf
        'Send the set command to the instrument
        WriteSerial(CallingFormName)
        'Read the answer and check that it is correct
        If ReadSerial(, CallingFormName, TAGSIZE, strExpectedAnswereOnT) = False Then

            Exit Function
        End If

        Dim strMsg As String
        strMsg = RxMessage
        booIsCheckOK = False
        'Check if the answer is "EXT:>" ?
        If InStr(strMsg, "EXT:>*!" & vbCr & vbLf, CompareMethod.Binary) > 0 Then
            booIsCheckOK = True
            cmdEXTWOLD = "EXTWOK"
        Else
            cmdEXTWOLD = "EXTWKO"
        End If

        RxMessage = ""

        Exit Function

    End Function

    ''' <summary>
    ''' Writes strIsEnabled after "&gt;EXT" over serial or routed TCPIP; both branches pass TAGSIZE
    ''' and the "*!" CR/LF terminator to ReadSerial, and a failed read returns the empty string set
    ''' at the start of each branch.
    ''' </summary>
    Private Function cmdEXTW(ByVal strIsEnabled As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim IntTotalChars As String
        Dim booIsCheckOK As Boolean
        Dim strExpectedAnswereOnT As String
        Dim strExpectedAnswereOffT As String

        If CallingFormName = "TCPIP" Then

            IntTotalChars = ""
            booIsCheckOK = False
            strExpectedAnswereOffT = ""
            strExpectedAnswereOnT = ""
            'Format the string to be transmitted
            TxMessage = ""
            cmdEXTW = ""

            'Format the string to be transmitted
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">EXT" & strIsEnabled & "*!"
            strExpectedAnswereOnT = "*!" & vbCr & vbLf
            strExpectedAnswereOnT = "*!" & vbCr & vbLf
            'Send the set command to the instrument
            RxON = True
            WriteSerial(CallingFormName)
            'Read the answer and check that it is correct
            Dim t As Threading.Thread = New Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCr & vbLf)
            While RxON = True
                Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While


            If ReadSerial(, CallingFormName, TAGSIZE, strExpectedAnswereOnT) = False Then

                Exit Function
            End If

            Dim strMsg As String
            strMsg = RxMessage
            booIsCheckOK = False
            'Check if the answer is "EXT:>" ?
            booIsCheckOK = False
            ' The routed acknowledgement is matched without its trailing CR/LF, while the serial
            ' branch requires "EXT:>*!" followed by CR/LF.
            If InStr(strMsg, "C*SNG" & DeviceDestination & "EXT:>*!", CompareMethod.Binary) > 0 Then

                booIsCheckOK = True

                cmdEXTW = "EXTWOK"
            Else
                cmdEXTW = "EXTWKO"
            End If
            RxMessage = ""
        Else

            IntTotalChars = ""
            booIsCheckOK = False
            strExpectedAnswereOffT = ""
            strExpectedAnswereOnT = ""
            'Format the string to be transmitted
            TxMessage = ""
            cmdEXTW = ""

            'Format the string to be transmitted
            TxMessage = CharUsedForComm & ">EXT" & strIsEnabled
            strExpectedAnswereOnT = "*!" & vbCr & vbLf

            strExpectedAnswereOnT = "*!" & vbCr & vbLf
            'Send the set command to the instrument
            WriteSerial(CallingFormName)
            'Read the answer and check that it is correct
            If ReadSerial(, CallingFormName, TAGSIZE, strExpectedAnswereOnT) = False Then

                Exit Function
            End If

            Dim strMsg As String
            strMsg = RxMessage
            booIsCheckOK = False
            'Check if the answer is "EXT:>" ?
            booIsCheckOK = False

            If InStr(strMsg, "EXT:>*!" & vbCr & vbLf, CompareMethod.Binary) > 0 Then
                booIsCheckOK = True
                cmdEXTW = "EXTWOK"
            Else
                cmdEXTW = "EXTWKO"
            End If

            RxMessage = ""

            RxMessage = ""
        End If
        Exit Function

    End Function


#End Region
    ' Fine del listing dei comandi

End Class
