' Wraps several device commands as request/reply exchanges. Each one builds a command from
' CharUsedForComm and a mnemonic into the shared TxMessage or TxMessageOUT, then sends it with
' WriteSerial or WriteModemGSM. It reads the answer into RxMessage or RxMessageOUT with ReadSerial
' or ReadModemGSM, checks it against a fixed pattern, and returns a short token, or an empty
' string when the read fails or the reply does not match. It clears the shared receive buffer
' before returning. When CallingFormName is "TCPIP", the command goes inside a "C*SNG" +
' destination … "*!" envelope, and a background ricevi thread is polled through RxON before the
' reply is read. The Remote variants use the GSM modem and expect the device to echo the command
' before its reply, and the phn variants first learn the firmware version to choose the reply
' terminator.
Option Strict Off
Option Explicit On

Imports clsNaNo.clsNaNo
Imports System.IO.Ports
Imports System.Threading

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    ''' <summary>
    ''' Writes the TAIM duration and returns "TAIMWOK" when the device acknowledges it, "TAIMWKO"
    ''' when any other reply arrives, and an empty string when the read fails or a runtime error
    ''' occurs.
    ''' </summary>
    Private Function cmdTAIMW(ByVal intDurata As Integer, _
                              Optional ByVal CallingFormName As String = "", _
                              Optional ByVal DeviceDestination As String = "", _
                              Optional ByVal DeviceSource As String = "") As String

        ' Any runtime error jumps to L0, so the function returns whatever result was assigned
        ' before the failure.
        On Error GoTo L0

        Dim Str As String

        ' "TCPIP" selects the envelope format and the threaded receive, and any other caller name
        ' uses the plain serial exchange.
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdTAIMW = ""
            ' The duration is left-padded to five digits and only the last five are kept: 42
            ' becomes "00042", and 123456 becomes "23456".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">TAIM" & Right("00000" & intDurata, 5) & "*!"

            ' RxON is raised before the write so the wait loop below cannot see it cleared by a
            ' previous exchange.
            RxON = True
            WriteSerial(CallingFormName)

            ' ricevi runs on its own thread with the terminator as its argument, and this method
            ' waits for that thread to set RxON to False.
            Dim tRead As New System.Threading.Thread(AddressOf ricevi)

            tRead.Start("*!" & Chr(13) & Chr(10))
            ' Polls every 200 ms while pumping UI messages, so the form stays responsive; if RxON
            ' is never cleared, this loop does not end.
            While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While

            ' On a failed read the function exits with the empty result set above.
            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            ' The acknowledgement may appear anywhere in the reply, but it must carry the same
            ' destination that was sent.
            If InStr(Str, "C*SNG" & DeviceDestination & "TAIM:>*!") > 0 Then
                cmdTAIMW = "TAIMWOK"
            Else
                cmdTAIMW = "TAIMWKO"
            End If

            ' Clearing the shared buffer keeps this reply from being parsed by the next command.
            RxMessage = ""

        Else

            TxMessage = ""
            cmdTAIMW = ""
            ' The serial form has no envelope; the terminator passed to ReadSerial is what ends
            ' the reply.
            TxMessage = CharUsedForComm & ">TAIM" & Right("00000" & intDurata, 5)
            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            ' Only the first TAGSIZE characters are compared with the acknowledgement, which is
            ' ten characters including CR LF, so the two match only when TAGSIZE and the reply
            ' agree on that length.
            If Mid(Str, 1, TAGSIZE) = "TAIM:>*!" & Chr(13) & Chr(10) Then
                cmdTAIMW = "TAIMWOK"
            Else
                cmdTAIMW = "TAIMWKO"
            End If

            RxMessage = ""

        End If

L0:

    End Function

    ''' <summary>
    ''' Modem version of the TAIM write: the result is "TAIMWOK" on "TAIM:Updated", "TAIMWKO" on
    ''' "BAD COMMAND", and empty otherwise. There is no On Error handler here, so runtime errors
    ''' reach the caller.
    ''' </summary>
    Private Function cmdTAIMWRemote(ByVal intDurata As Integer, _
                                    Optional ByVal CallingFormName As String = "") As String

        Dim ChrPosition As Integer
        Dim ChrFinePO As Integer
        Dim strReply As String
        Dim Str As String

        TxMessageOUT = ""
        cmdTAIMWRemote = ""
        TxMessageOUT = CharUsedForComm & ">TAIM" & Right("00000" & intDurata, 5)
        ' The modem path adds CR LF itself, and ReadModemGSM is given a timeout of 3.
        WriteModemGSM(TxMessageOUT & Chr(13) & Chr(10), CallingFormName)

        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
            Exit Function
        End If

        Str = RxMessageOUT

        ' The reply must begin with the echoed command; this six-character comparison can only
        ' match when CharUsedForComm is a single character.
        If Mid(Str, 1, 6) = CharUsedForComm & ">TAIM" Then
            ChrPosition = InStr(1, Str, Chr(13) & Chr(10))
            ' The search for a second CR LF after the end of the echo line checks that a reply
            ' line has fully arrived after the echo.
            ChrFinePO = InStr(ChrPosition + 2, Str, Chr(13) & Chr(10))
            If ChrFinePO > 0 Then
                strReply = Mid(Str, ChrPosition)
                ' The keyword search runs over the whole buffer, echo included.
                If InStr(Str, "TAIM:Updated") > 0 Then
                    cmdTAIMWRemote = "TAIMWOK"
                ElseIf InStr(Str, "BAD COMMAND") > 0 Then
                    cmdTAIMWRemote = "TAIMWKO"
                Else
                    cmdTAIMWRemote = ""
                End If
            Else
                cmdTAIMWRemote = ""
            End If
        Else
            cmdTAIMWRemote = ""
        End If

        RxMessageOUT = ""

    End Function

    ''' <summary>
    ''' Reads the TTV value over the plain serial link and returns "TTV," plus the value as an
    ''' integer, or an empty string.
    ''' </summary>
    Private Function cmdTTVOLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo L0

        Dim ChrPosition As Integer
        Dim ChrFinePO As Integer
        Dim strValue As String
        Dim Str As String

        TxMessage = ""
        cmdTTVOLD = ""
        TxMessage = CharUsedForComm & "<TTV"
        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
            Exit Function
        End If

        Str = RxMessage

        ' Only a reply that starts with "TTV:" and contains a CR LF after the colon is accepted.
        If Mid(Str, 1, 4) = "TTV:" Then
            ChrPosition = InStr(Str, ":")
            ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
            If ChrFinePO > 0 Then
                ' Exactly two characters after the colon are taken: "TTV:07*!" gives "07", and
                ' CInt turns that into "TTV,7". A non-numeric pair raises an error, which jumps to
                ' L0 with the empty result.
                strValue = Mid(Str, ChrPosition + 1, 2)
                cmdTTVOLD = "TTV," & CInt(strValue)
            Else
                cmdTTVOLD = ""
            End If
        Else
            cmdTTVOLD = ""
        End If

        RxMessage = ""

L0:

    End Function

    ''' <summary>
    ''' Same as cmdTTVOLD, plus the enveloped TCPIP path with the threaded receive.
    ''' </summary>
    Private Function cmdTTV(Optional ByVal CallingFormName As String = "", _
                            Optional ByVal DeviceDestination As String = "", _
                            Optional ByVal DeviceSource As String = "") As String

        On Error GoTo L0

        Dim ChrPosition As Integer
        Dim ChrFinePO As Integer
        Dim strValue As String
        Dim Str As String

        ' In the TCPIP path the value is read after the first colon of the whole reply, so
        ' everything before "TTV:" in the envelope must be free of colons.
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdTTV = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<TTV*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim tRead As New System.Threading.Thread(AddressOf ricevi)

            tRead.Start("*!" & Chr(13) & Chr(10))
            While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            ' The reply must contain "C*SNG", the destination and "TTV:" to be parsed.
            If InStr(Str, "C*SNG" & DeviceDestination & "TTV:") > 0 Then
                ChrPosition = InStr(Str, ":")
                ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                If ChrFinePO > 0 Then
                    strValue = Mid(Str, ChrPosition + 1, 2)
                    cmdTTV = "TTV," & CInt(strValue)
                Else
                    cmdTTV = ""
                End If
            Else
                cmdTTV = ""
            End If

            RxMessage = ""

        Else

            TxMessage = ""
            cmdTTV = ""
            TxMessage = CharUsedForComm & "<TTV"
            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            If Mid(Str, 1, 4) = "TTV:" Then
                ChrPosition = InStr(Str, ":")
                ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                If ChrFinePO > 0 Then
                    strValue = Mid(Str, ChrPosition + 1, 2)
                    cmdTTV = "TTV," & CInt(strValue)
                Else
                    cmdTTV = ""
                End If
            Else
                cmdTTV = ""
            End If

            RxMessage = ""

        End If

L0:

    End Function

    ''' <summary>
    ''' Modem read of TTV. A scheduled call waits longer per read and retries, while an interactive
    ''' call makes a single attempt.
    ''' </summary>
    Private Function cmdTTVRemote(Optional ByVal FromScheduling As Boolean = False, _
                                  Optional ByVal CallingFormName As String = "") As String

        On Error GoTo L0

        Dim lngRetry As Long
        Dim ChrPosition As Integer
        Dim ChrFinePO As Integer
        Dim strValue As String
        Dim intTimeOut As Integer
        Dim Str As String

        ' Scheduled calls pass 6 to ReadModemGSM and interactive calls pass 3.
        If FromScheduling = True Then
            intTimeOut = 6
        Else
            intTimeOut = 3
        End If

        lngRetry = 0

        ' One counter covers both read failures and replies without the echo, so a scheduled call
        ' makes at most six sends.
        Do
            TxMessageOUT = ""
            cmdTTVRemote = ""
            TxMessageOUT = CharUsedForComm & "<TTV"
            WriteModemGSM(TxMessageOUT & Chr(13) & Chr(10), CallingFormName)

            ' An interactive call gives up on the first failed read; a scheduled call clears the
            ' buffer and resends until the sixth failure, then returns empty.
            If ReadModemGSM(intTimeOut, False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                If FromScheduling = True Then
                    lngRetry = lngRetry + 1
                    If lngRetry >= 6 Then
                        Exit Function
                    End If
                    RxMessageOUT = ""
                    Continue Do
                End If
                Exit Function
            End If

            ' An interactive call parses the first reply it gets, without looking for the echo.
            If FromScheduling = False Then
                Exit Do
            End If

            ' Anything received before the echo is dropped, so the echo starts at position 1 for
            ' the prefix check below.
            If InStr(1, RxMessageOUT, CharUsedForComm & "<TTV") > 0 Then
                RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<TTV"))
                Exit Do
            End If

            ' After six replies without the echo the loop ends anyway; the prefix check then fails
            ' and the result is empty.
            lngRetry = lngRetry + 1
            If lngRetry >= 6 Then
                Exit Do
            End If
        Loop

        Str = RxMessageOUT

        ' A five-character prefix, which matches only when CharUsedForComm is a single character.
        If Mid(Str, 1, 5) = CharUsedForComm & "<TTV" Then
            ' The value is read from the fixed position 13 up to the next CR LF.
            ChrPosition = 12
            ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
            If ChrFinePO > 0 Then
                ' For example, with "25" at positions 13–14 and CR LF at 15, the length is 15 − 12
                ' − 1 = 2, giving "TTV,25". Text that CInt cannot convert raises an error and
                ' jumps to L0.
                strValue = Mid(Str, ChrPosition + 1, ChrFinePO - ChrPosition - 1)
                cmdTTVRemote = "TTV," & CInt(strValue)
            Else
                cmdTTVRemote = ""
            End If
        Else
            cmdTTVRemote = ""
        End If

        RxMessageOUT = ""

' Any runtime error jumps to L0, and the result set so far is returned.
L0:

    End Function

    ''' <summary>
    ''' Writes the TTV value over the plain serial link and returns "TTVWOK" or "TTVWKO", or an
    ''' empty string when the read fails.
    ''' </summary>
    Private Function cmdTTVWOLD(ByVal intDurata As Integer, _
                                Optional ByVal CallingFormName As String = "") As String

        On Error GoTo L0

        Dim Str As String

        TxMessage = ""
        cmdTTVWOLD = ""
        ' The value is padded to two digits and only the last two are kept: 5 gives "05", and 123
        ' gives "23".
        TxMessage = CharUsedForComm & ">TTV" & Right("00" & intDurata, 2)
        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
            Exit Function
        End If

        Str = RxMessage

        ' The nine-character comparison covers "TTV:>*!" plus CR LF, so the acknowledgement must
        ' be at the very start of the buffer.
        If Mid(Str, 1, 9) = "TTV:>*!" & Chr(13) & Chr(10) Then
            cmdTTVWOLD = "TTVWOK"
        Else
            cmdTTVWOLD = "TTVWKO"
        End If

        RxMessage = ""

L0:

    End Function

    ''' <summary>
    ''' Same as cmdTTVWOLD, plus the enveloped TCPIP path with the threaded receive.
    ''' </summary>
    Private Function cmdTTVW(ByVal intDurata As Integer, _
                             Optional ByVal CallingFormName As String = "", _
                             Optional ByVal DeviceDestination As String = "", _
                             Optional ByVal DeviceSource As String = "") As String

        On Error GoTo L0

        Dim Str As String

        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdTTVW = ""
            ' The value sits inside the envelope, and "*!" closes the message.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">TTV" & Right("00" & intDurata, 2) & "*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim tRead As New System.Threading.Thread(AddressOf ricevi)

            tRead.Start("*!" & Chr(13) & Chr(10))
            While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            ' In the TCPIP path the acknowledgement may appear anywhere, but it must carry the
            ' destination that was sent.
            If InStr(Str, "C*SNG" & DeviceDestination & "TTV:>*!") > 0 Then
                cmdTTVW = "TTVWOK"
            Else
                cmdTTVW = "TTVWKO"
            End If

            RxMessage = ""

        Else

            TxMessage = ""
            cmdTTVW = ""
            TxMessage = CharUsedForComm & ">TTV" & Right("00" & intDurata, 2)
            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
                Exit Function
            End If

            Str = RxMessage

            If Mid(Str, 1, 9) = "TTV:>*!" & Chr(13) & Chr(10) Then
                cmdTTVW = "TTVWOK"
            Else
                cmdTTVW = "TTVWKO"
            End If

            RxMessage = ""

        End If

L0:

    End Function

    ''' <summary>
    ''' Modem version of the TTV write: the result is "TTVWOK" on "TTV:Updated", "TTVWKO" on "BAD
    ''' COMMAND", and empty otherwise. Runtime errors are not caught here.
    ''' </summary>
    Private Function cmdTTVWRemote(ByVal intDurata As Integer, _
                                   Optional ByVal CallingFormName As String = "") As String

        Dim ChrPosition As Integer
        Dim ChrFinePO As Integer
        Dim strReply As String
        Dim Str As String

        TxMessageOUT = ""
        cmdTTVWRemote = ""
        ' The same two-digit padding as cmdTTVW, sent with CR LF and read with a timeout of 3.
        TxMessageOUT = CharUsedForComm & ">TTV" & Right("00" & intDurata, 2)
        WriteModemGSM(TxMessageOUT & Chr(13) & Chr(10), CallingFormName)

        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & Chr(13) & Chr(10)) = False Then
            Exit Function
        End If

        Str = RxMessageOUT

        ' The echo check mirrors cmdTAIMWRemote: a first CR LF ends the echo line, and a second
        ' one must follow it.
        If Mid(Str, 1, 5) = CharUsedForComm & ">TTV" Then
            ChrPosition = InStr(1, Str, Chr(13) & Chr(10))
            ChrFinePO = InStr(ChrPosition + 2, Str, Chr(13) & Chr(10))
            If ChrFinePO > 0 Then
                strReply = Mid(Str, ChrPosition)
                If InStr(Str, "TTV:Updated") > 0 Then
                    cmdTTVWRemote = "TTVWOK"
                ElseIf InStr(Str, "BAD COMMAND") > 0 Then
                    cmdTTVWRemote = "TTVWKO"
                Else
                    cmdTTVWRemote = ""
                End If
            Else
                cmdTTVWRemote = ""
            End If
        Else
            cmdTTVWRemote = ""
        End If

        RxMessageOUT = ""

    End Function

    ''' <summary>
    ''' Sends the phn-AT&amp;N request for Position over serial and returns CharUsedForComm +
    ''' "=phn-AT&amp;N," + the text the device returns after ";". If no firmware version is
    ''' obtained, nothing is sent and the function ends without a result.
    ''' </summary>
    Private Function cmdPHN_AT_NOLD(ByVal Position As Integer, _
                                    Optional ByVal CallingFormName As String = "") As String

        On Error GoTo L1

        Dim ChrPosition As Integer
        Dim ChrFinePL As Integer
        Dim ChrFinePO As Integer
        Dim FWVer As String
        Dim UnlockReply As String
        Dim NumFWVer As String

        FWVer = ""
        ' The terminator defaults to "0" + CR and stays so when the version text has no dot.
        UnlockReply = "0" & Chr(13) 'Vecchio protocollo di sblocco

        ' The version text must contain two dots followed later by " ->" for the number between
        ' them to be extracted.
        FWVer = cmdVER(CommType, True, "", "")

        If FWVer <> "" Then
            ChrPosition = InStr(FWVer, ".")
            If ChrPosition > 0 Then

                ChrFinePL = InStr(ChrPosition + 1, FWVer, ".")
                ' With only one dot, the function leaves before any result is assigned, so the
                ' caller receives Nothing.
                If ChrFinePL <= 0 Then
                    Exit Function
                End If

                ' For example, "A.B.34 ->" has its second dot at 4 and " ->" at 7, so Mid takes
                ' two characters, "34". If " ->" is missing, the negative length raises an error
                ' that jumps to L1.
                ChrFinePO = InStr(ChrFinePL + 1, FWVer, " ->")
                FWVer = Mid(FWVer, ChrFinePL + 1, ChrFinePO - ChrFinePL - 1)

                NumFWVer = Replace(FWVer, ".", "")

                ' Dots are removed before CInt. A version at or above CnstIntFwNewVersion ends its
                ' reply with "=*!" + CR LF, and older ones with "0" + CR.
                If CInt(NumFWVer) >= CnstIntFwNewVersion Then
                    UnlockReply = "=*!" & Chr(13) & Chr(10)
                Else
                    UnlockReply = "0" & Chr(13) 'Vecchio protocollo di sblocco
                End If

            End If

            TxMessage = ""
            cmdPHN_AT_NOLD = ""
            ' Position is appended with no padding.
            TxMessage = CharUsedForComm & "=phn-AT&N" & Position
            WriteSerial(CallingFormName)

            ' ReadSerial is given TAGSIZE and the terminator chosen from the firmware version.
            If ReadSerial(False, CallingFormName, TAGSIZE, UnlockReply) = False Then
                Exit Function
            End If

            Dim Str As String = RxMessage
            Dim strSN As String

            'gestione eco
            If Mid(Str, 1, 7) = "PHN:=*!" Then
                ' The reply is taken whether "PHN:=*!" begins the buffer or appears later in it;
                ' both paths extract the same text.
                ChrPosition = InStr(Str, ";")
                ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                If ChrFinePO > 0 Then
                    ' The length reduces to CR LF position − ";" position − 1. For "PHN:=*!;123"
                    ' followed by CR LF, ";" is at 8 and CR LF at 12, giving "123".
                    strSN = Mid(Str, ChrPosition + 1, (Len(Str) - ChrPosition - 1) - (Len(Str) - ChrFinePO))
                    cmdPHN_AT_NOLD = CharUsedForComm & "=phn-AT&N," & strSN
                Else
                    cmdPHN_AT_NOLD = ""
                End If
            Else

                If InStr(Str, "PHN:=*!") > 0 Then
                    ChrPosition = InStr(Str, ";")
                    ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                    If ChrFinePO > 0 Then
                        strSN = Mid(Str, ChrPosition + 1, (Len(Str) - ChrPosition - 1) - (Len(Str) - ChrFinePO))
                        cmdPHN_AT_NOLD = CharUsedForComm & "=phn-AT&N," & strSN
                    Else
                        cmdPHN_AT_NOLD = ""
                    End If
                Else
                    cmdPHN_AT_NOLD = ""
                End If

            End If

            RxMessage = ""
        End If

L1:

    End Function

    ''' <summary>
    ''' Same exchange as cmdPHN_AT_NOLD, but it uses the cached privDeviceFw when available and
    ''' supports the TCPIP envelope.
    ''' </summary>
    Private Function cmdPHN_AT_N(ByVal Position As Integer, _
                                  Optional ByVal CallingFormName As String = "", _
                                  Optional ByVal DeviceDestination As String = "", _
                                  Optional ByVal DeviceSource As String = "") As String

        On Error GoTo L1

        Dim ChrPosition As Integer
        Dim ChrFinePL As Integer
        Dim ChrFinePO As Integer
        Dim FWVer As String
        Dim UnlockReply As String
        Dim NumFWVer As String

        Dim Str As String
        Dim strSN As String

        FWVer = ""
        UnlockReply = "0" & Chr(13) 'Vecchio protocollo di sblocco

        If CallingFormName = "TCPIP" Then

            ' cmdVER is called only when no firmware string is cached. The cached value gets " ->"
            ' appended so the same parser can find the end of the version.
            If privDeviceFw = "" Then
                FWVer = cmdVER(CommType, True, DeviceDestination, DeviceSource)
            Else
                FWVer = (privDeviceFw & " ->")
            End If

            If FWVer <> "" Then
                ChrPosition = InStr(FWVer, ".")
                If ChrPosition > 0 Then

                    ChrFinePL = InStr(ChrPosition + 1, FWVer, ".")
                    If ChrFinePL <= 0 Then
                        Exit Function
                    End If

                    ' Same version extraction as the serial path: the number lies between the
                    ' second dot and " ->".
                    ChrFinePO = InStr(ChrFinePL + 1, FWVer, " ->")
                    FWVer = Mid(FWVer, ChrFinePL + 1, ChrFinePO - ChrFinePL - 1)

                    NumFWVer = Replace(FWVer, ".", "")

                    If CInt(NumFWVer) >= CnstIntFwNewVersion Then
                        UnlockReply = "=*!" & Chr(13) & Chr(10)
                    Else
                        UnlockReply = "0" & Chr(13) 'Vecchio protocollo di sblocco
                    End If

                End If

                TxMessage = ""
                cmdPHN_AT_N = ""
                TxMessage = CharUsedForComm & "=phn-AT&N" & Position

                ' This envelope replaces the plain command assigned just above, so the plain form
                ' is never sent on this path.
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=phn-AT&N" & Position & "*!"

                RxON = True
                WriteSerial(CallingFormName)

                Dim tRead As New System.Threading.Thread(AddressOf ricevi)

                ' Chr(&HD) & Chr(&HA) is the same CR LF terminator that the other methods pass to
                ' ricevi.
                tRead.Start("*!" & Chr(&HD) & Chr(&HA))
                While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                End While

                ' The read uses the firmware-dependent terminator rather than the "*!" CR LF given
                ' to ricevi.
                If ReadSerial(False, CallingFormName, TAGSIZE, UnlockReply) = False Then
                    Exit Function
                End If

                Str = RxMessage

                ' In the TCPIP path the reply is accepted anywhere in the buffer, and the text
                ' between ";" and the next CR LF is returned.
                If InStr(Str, "PHN:=*!") > 0 Then
                    ChrPosition = InStr(Str, ";")
                    ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                    If ChrFinePO > 0 Then
                        strSN = Mid(Str, ChrPosition + 1, (Len(Str) - ChrPosition - 1) - (Len(Str) - ChrFinePO))
                        cmdPHN_AT_N = CharUsedForComm & "=phn-AT&N," & strSN
                    Else
                        cmdPHN_AT_N = ""
                    End If
                Else
                    cmdPHN_AT_N = ""
                End If

                RxMessage = ""

            End If

        Else

            ' The serial path calls cmdVER without a destination or source.
            If privDeviceFw = "" Then
                FWVer = cmdVER(CommType, True, "", "")
            Else
                FWVer = (privDeviceFw & " ->")
            End If

            If FWVer <> "" Then
                ChrPosition = InStr(FWVer, ".")
                If ChrPosition > 0 Then

                    ChrFinePL = InStr(ChrPosition + 1, FWVer, ".")
                    If ChrFinePL <= 0 Then
                        Exit Function
                    End If

                    ChrFinePO = InStr(ChrFinePL + 1, FWVer, " ->")
                    FWVer = Mid(FWVer, ChrFinePL + 1, ChrFinePO - ChrFinePL - 1)

                    NumFWVer = Replace(FWVer, ".", "")

                    If CInt(NumFWVer) >= CnstIntFwNewVersion Then
                        UnlockReply = "=*!" & Chr(13) & Chr(10)
                    Else
                        UnlockReply = "0" & Chr(13) 'Vecchio protocollo di sblocco
                    End If

                End If

                TxMessage = ""
                cmdPHN_AT_N = ""
                ' No envelope is used on the serial path.
                TxMessage = CharUsedForComm & "=phn-AT&N" & Position
                WriteSerial(CallingFormName)

                If ReadSerial(False, CallingFormName, TAGSIZE, UnlockReply) = False Then
                    Exit Function
                End If

                Str = RxMessage

                'gestione eco
                If Mid(Str, 1, 7) = "PHN:=*!" Then
                    ' This is the same extraction of the text after ";" as in the TCPIP path,
                    ' applied to a reply that begins with "PHN:=*!".
                    ChrPosition = InStr(Str, ";")
                    ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                    If ChrFinePO > 0 Then
                        strSN = Mid(Str, ChrPosition + 1, (Len(Str) - ChrPosition - 1) - (Len(Str) - ChrFinePO))
                        cmdPHN_AT_N = CharUsedForComm & "=phn-AT&N," & strSN
                    Else
                        cmdPHN_AT_N = ""
                    End If
                Else

                    If InStr(Str, "PHN:=*!") > 0 Then
                        ChrPosition = InStr(Str, ";")
                        ChrFinePO = InStr(ChrPosition + 1, Str, Chr(13) & Chr(10))
                        If ChrFinePO > 0 Then
                            strSN = Mid(Str, ChrPosition + 1, (Len(Str) - ChrPosition - 1) - (Len(Str) - ChrFinePO))
                            cmdPHN_AT_N = CharUsedForComm & "=phn-AT&N," & strSN
                        Else
                            cmdPHN_AT_N = ""
                        End If
                    Else
                        cmdPHN_AT_N = ""
                    End If

                End If

                RxMessage = ""
            End If

        End If

L1:

    End Function

End Class
