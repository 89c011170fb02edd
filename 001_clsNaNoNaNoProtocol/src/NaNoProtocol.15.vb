' Builds, sends and decodes the QNM, QMS and IPA read and write commands. Each method composes
' TxMessage from CharUsedForComm, a command code and zero-padded fields, calls WriteSerial, then
' calls ReadSerial up to the "*!"+CrLf terminator and inspects RxMessage. When CallingFormName is
' "TCPIP", the request is wrapped as "C*SNG" + DeviceDestination + ... + "*!", RxON is raised, a
' ricevi thread is started, and the method pumps UI messages until RxON falls before it reads.
' Read commands return CharUsedForComm & "<CODE," plus the trimmed payload, or an empty string;
' write commands return an OK/KO token such as "QNMWOK"/"QNMWKO". The IPA methods first read the
' firmware version through cmdVER, or through the cached privDeviceFw, and may answer without
' sending the IPA request.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Math

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    ''' <summary>
    ''' Returns CharUsedForComm &amp; "&lt;QNM," &amp; payload when the reply matches. It returns ""
    ''' when ReadSerial fails, when the header does not match, or when no CrLf follows the colon.
    ''' </summary>
    Private Function cmdQNM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Any runtime error jumps to ErrorHandler, and the function returns what was assigned so
        ' far, here an empty string. One example is Mid getting a negative length because fewer
        ' than five characters follow the colon.
        On Error GoTo ErrorHandler
        Dim charIndex As Integer, charIndex1 As Integer, strTemp As String, strResult As String, StringReceived As String
        Dim oThread As Thread

        ' Only the literal "TCPIP" selects the routed framing. Every other CallingFormName value
        ' uses the bare framing and is passed on unchanged to WriteSerial and ReadSerial.
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdQNM = ""

            ' Routed request: "C*SNG", the destination, the command, then a "*!" trailer. For
            ' example, destination "01" gives "C*SNG01" & CharUsedForComm & "<QNM*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<QNM*!"
            ' RxON is raised before the write and before the receiver thread starts, so the wait
            ' loop below sees it True from the start.
            RxON = True
            WriteSerial(CallingFormName)
            oThread = New Thread(AddressOf ricevi)
            ' ricevi gets the expected terminator string as its thread argument.
            oThread.Start("*!" & vbCrLf)
            ' Polls every 200 ms while DoEvents keeps the UI responsive. The loop has no timeout
            ' of its own and ends only when RxON turns False.
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            Loop
            ' A False result returns "" and also skips the clearing of RxMessage further down.
            If (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False) Then
                Exit Function
            End If
            StringReceived = RxMessage

            ' In the routed branch the echoed header may appear anywhere in the reply, not only at
            ' its start.
            If InStr(StringReceived, "C*SNG" & DeviceDestination & "QNM:") > 0 Then
                ' The payload begins after the first colon in the whole reply, and a CrLf must
                ' follow that colon for the reply to count.
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    ' Drops the last five characters: the four-character "*!"+CrLf terminator when
                    ' it ends the reply, plus one more. For example, "QNM:ABCDx*!"+CrLf leaves
                    ' "ABCDx*!"+CrLf after the colon and then "ABCD".
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    ' The result echoes the request form with a comma, such as CharUsedForComm &
                    ' "<QNM,ABCD". Trim removes only leading and trailing spaces.
                    strResult = CharUsedForComm & "<QNM," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If
            ' The shared receive buffer is emptied once decoded, so it is blank for the next
            ' command.
            RxMessage = ""
            cmdQNM = strResult
        Else
            TxMessage = ""
            cmdQNM = ""

            ' The serial request carries no destination and no "*!" trailer, and no receiver
            ' thread is started. ReadSerial alone collects the reply.
            TxMessage = CharUsedForComm & "<QNM"
            WriteSerial(CallingFormName)
            If (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False) Then
                Exit Function
            End If
            StringReceived = RxMessage

            ' Here the reply must begin exactly with "QNM:". Any leading character makes the
            ' result "".
            If Mid(StringReceived, 1, 4) = "QNM:" Then
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    strResult = CharUsedForComm & "<QNM," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If
            RxMessage = ""
            cmdQNM = strResult
        End If

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Serial-only write of two QNM positions. Each is left-padded with zeros to three characters
    ''' and cut to its last three, so "7" becomes "007" and "1234" becomes "234".
    ''' </summary>
    Private Function cmdQNMWOLD(ByVal strPos1 As String, ByVal strPos2 As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler
        Dim strInitialBar As String, StringReceived As String, StringToCheck As String
        Dim isOKCreate As Boolean
        strInitialBar = ""
        isOKCreate = False
        StringToCheck = ""

        TxMessage = ""
        cmdQNMWOLD = ""

        ' For example, positions "5" and "12" give CharUsedForComm & ">QNM005012".
        TxMessage = CharUsedForComm & ">QNM" & Right("000" & strPos1, 3) & Right("000" & strPos2, 3)
        StringToCheck = "*!" & vbCrLf
        WriteSerial(CallingFormName)
        ' This write passes TAGSIZE as ReadSerial's third argument, while the read commands pass
        ' 0.
        If (ReadSerial(False, CallingFormName, TAGSIZE, StringToCheck) = False) Then
            Exit Function
        End If
        StringReceived = RxMessage
        isOKCreate = False

        ' There are three outcomes. The exact acknowledgement "QNM:>*!"+CrLf anywhere in the reply
        ' gives "QNMWOK", any other reply gives "QNMWKO", and a failed ReadSerial leaves "".
        If InStr(StringReceived, "QNM:>*!" & vbCrLf) > 0 Then
            cmdQNMWOLD = "QNMWOK"
        Else
            cmdQNMWOLD = "QNMWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Same write as cmdQNMWOLD with a routed branch added. Callers get "QNMWOK", "QNMWKO", or ""
    ''' when ReadSerial fails or an error is raised.
    ''' </summary>
    Private Function cmdQNMW(ByVal strPos1 As String, ByVal strPos2 As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler
        Dim strInitialBar As String, StringReceived As String, StringToCheck As String
        Dim isOKCreate As Boolean
        Dim oThread As Thread

        strInitialBar = ""
        isOKCreate = False
        StringToCheck = ""
        If CallingFormName = "TCPIP" Then
            TxMessage = ""

            cmdQNMW = ""
            ' For example, destination "01" with positions "5" and "12" gives "C*SNG01" &
            ' CharUsedForComm & ">QNM005012*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">QNM" & Right("000" & strPos1, 3) & Right("000" & strPos2, 3) & "*!"
            StringToCheck = "*!" & vbCrLf
            ' Raised before the write and the thread start, so the wait loop cannot fall straight
            ' through.
            RxON = True
            WriteSerial(CallingFormName)
            oThread = New Thread(AddressOf ricevi)
            oThread.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            Loop
            ' The receiver thread has finished its wait, but ReadSerial must still succeed before
            ' the reply is judged.
            If ReadSerial(False, CallingFormName, TAGSIZE, StringToCheck) = False Then
                Exit Function
            End If
            StringReceived = RxMessage
            isOKCreate = False

            ' The routed acknowledgement is matched without the trailing CrLf, unlike the serial
            ' check below.
            If InStr(StringReceived, "C*SNG" & DeviceDestination & "QNM:>*!") > 0 Then
                cmdQNMW = "QNMWOK"
            Else
                cmdQNMW = "QNMWKO"
            End If
            RxMessage = ""
        Else
            TxMessage = ""

            cmdQNMW = ""
            TxMessage = CharUsedForComm & ">QNM" & Right("000" & strPos1, 3) & Right("000" & strPos2, 3)
            StringToCheck = "*!" & vbCrLf
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, TAGSIZE, StringToCheck) = False Then
                Exit Function
            End If
            StringReceived = RxMessage
            isOKCreate = False

            ' The serial acknowledgement must include CrLf, so "QNM:>*!" alone at the end of a
            ' reply counts as "QNMWKO".
            If InStr(StringReceived, "QNM:>*!" & vbCrLf) > 0 Then
                cmdQNMW = "QNMWOK"
            Else
                cmdQNMW = "QNMWKO"
            End If
            RxMessage = ""
        End If

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Serial-only read of one QMS configuration. Right("0" &amp; x, 1) keeps only the last
    ''' character, so "3" stays "3", "12" becomes "2" and "" becomes "0".
    ''' </summary>
    Private Function cmdQMSOLD(ByVal strIDConfig As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler
        Dim charIndex As Integer, charIndex1 As Integer, strTemp As String, strResult As String, StringReceived As String

        TxMessage = ""
        cmdQMSOLD = ""

        TxMessage = CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        StringReceived = RxMessage

        ' The five-character header is "QMS", the one-character id and ":", for example "QMS3:". A
        ' reply carrying another id fails the match and returns "".
        If Mid(StringReceived, 1, 5) = "QMS" & Right("0" & strIDConfig, 1) & ":" Then
            charIndex = InStr(StringReceived, ":")
            charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
            If charIndex1 > 0 Then
                strTemp = Mid(StringReceived, charIndex + 1)
                ' Same five-character trim as the QNM read, applied to everything after the first
                ' colon.
                strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                strResult = CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1) & "," & Trim(strTemp)
            Else
                strResult = ""
            End If
        Else
            strResult = ""
        End If
        RxMessage = ""
        cmdQMSOLD = strResult

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' QMS read with a routed branch. The id is sent and matched as a single character in both
    ''' branches.
    ''' </summary>
    Private Function cmdQMS(ByVal strIDConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler
        Dim charIndex As Integer, charIndex1 As Integer, strTemp As String, strResult As String, StringReceived As String
        Dim oThread As Thread

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdQMS = ""

            ' For example, destination "01" and id "3" give "C*SNG01" & CharUsedForComm &
            ' "<QMS3*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            oThread = New Thread(AddressOf ricevi)
            oThread.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            StringReceived = RxMessage

            ' Substring match on the routed header, for example "C*SNG01QMS3:".
            If InStr(StringReceived, "C*SNG" & DeviceDestination & "QMS" & Right("0" & strIDConfig, 1) & ":") > 0 Then
                ' The split uses the first colon found anywhere in the reply, including any inside
                ' the echoed header.
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    strResult = CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1) & "," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If
            RxMessage = ""
            cmdQMS = strResult
        Else
            TxMessage = ""
            cmdQMS = ""

            TxMessage = CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            StringReceived = RxMessage

            ' In the serial branch the header must start the reply, for example "QMS3:".
            If Mid(StringReceived, 1, 5) = "QMS" & Right("0" & strIDConfig, 1) & ":" Then
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    ' Removes the last five characters of the text after the colon before it is
                    ' trimmed and appended.
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    strResult = CharUsedForComm & "<QMS" & Right("0" & strIDConfig, 1) & "," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If
            RxMessage = ""
            cmdQMS = strResult
        End If

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Serial-only QMS write: one id character, then strMicro and strSpeaker padded to two
    ''' characters each. For example, id "1", micro "5" and speaker "10" give CharUsedForComm &amp;
    ''' "&gt;QMS10510".
    ''' </summary>
    Private Function cmdQMSWOLD(ByVal strIDConfig As String, ByVal strMicro As String, ByVal strSpeaker As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler
        Dim strInitialBar As String, StringReceived As String, StringToCheck As String
        Dim isOKCreate As Boolean
        strInitialBar = ""
        isOKCreate = False
        StringToCheck = ""

        TxMessage = ""
        cmdQMSWOLD = ""

        TxMessage = CharUsedForComm & ">QMS" & Right("0" & strIDConfig, 1) & Right("00" & strMicro, 2) & Right("00" & strSpeaker, 2)
        StringToCheck = "*!" & vbCrLf
        WriteSerial(CallingFormName)
        ' Unlike the QNM writes, this passes 0 rather than TAGSIZE to ReadSerial.
        If ReadSerial(False, CallingFormName, 0, StringToCheck) = False Then
            Exit Function
        End If
        StringReceived = RxMessage
        isOKCreate = False

        ' The acknowledgement does not include the id, so any "QMS:>*!"+CrLf counts as success.
        If InStr(StringReceived, "QMS:>*!" & vbCrLf) > 0 Then
            cmdQMSWOLD = "QMSWOK"
        Else
            cmdQMSWOLD = "QMSWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' QMS write with a routed branch, returning "QMSWOK", "QMSWKO", or "" when ReadSerial fails or
    ''' an error is raised.
    ''' </summary>
    Private Function cmdQMSW(ByVal strIDConfig As String, ByVal strMicro As String, ByVal strSpeaker As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler
        Dim strInitialBar As String, StringReceived As String, StringToCheck As String
        Dim isOKCreate As Boolean
        Dim oThread As Thread

        strInitialBar = ""
        isOKCreate = False
        StringToCheck = ""
        If CallingFormName = "TCPIP" Then
            TxMessage = ""

            cmdQMSW = ""
            ' For example, destination "01", id "1", micro "5" and speaker "10" give "C*SNG01" &
            ' CharUsedForComm & ">QMS10510*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">QMS" & Right("0" & strIDConfig, 1) & Right("00" & strMicro, 2) & Right("00" & strSpeaker, 2) & "*!"
            StringToCheck = "*!" & vbCrLf
            RxON = True
            WriteSerial(CallingFormName)
            oThread = New Thread(AddressOf ricevi)
            oThread.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, StringToCheck) = False Then
                Exit Function
            End If
            StringReceived = RxMessage
            isOKCreate = False

            ' The routed acknowledgement omits CrLf and must follow the echoed destination.
            If InStr(StringReceived, "C*SNG" & DeviceDestination & "QMS:>*!") > 0 Then
                cmdQMSW = "QMSWOK"
            Else
                cmdQMSW = "QMSWKO"
            End If
            RxMessage = ""
        Else
            TxMessage = ""

            cmdQMSW = ""
            TxMessage = CharUsedForComm & ">QMS" & Right("0" & strIDConfig, 1) & Right("00" & strMicro, 2) & Right("00" & strSpeaker, 2)
            StringToCheck = "*!" & vbCrLf
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, StringToCheck) = False Then
                Exit Function
            End If
            StringReceived = RxMessage
            isOKCreate = False

            ' The serial acknowledgement must include CrLf.
            If InStr(StringReceived, "QMS:>*!" & vbCrLf) > 0 Then
                cmdQMSW = "QMSWOK"
            Else
                cmdQMSW = "QMSWKO"
            End If
            RxMessage = ""
        End If

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Serial-only IPA read with a firmware gate. cmdVER is queried first, and an empty answer
    ''' returns "" without sending IPA.
    ''' </summary>
    Private Function cmdIPAOLD(ByVal strPos As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler
        Dim strResult As String

        Dim charIndex As Integer, charIndex1 As Integer, charIndex2 As Integer, strTemp As String
        Dim StringReceived As String, CurrentDeviceFw As String
        cmdIPAOLD = ""
        ' The version is always read fresh here, whereas cmdIPA reuses privDeviceFw when it is
        ' set.
        CurrentDeviceFw = cmdVER(CallingFormName, True, "", "")
        'Verifica se è possibile eseguire la programmazione
        If CurrentDeviceFw = "" Then
            Exit Function
        End If

        ' The version text is cut between its second dot and the following " ->", its dots are
        ' removed, and it is compared as an integer. For example, "a.b.1.14 ->" yields "1.14",
        ' then 114.
        charIndex = InStr(CurrentDeviceFw, ".")
        ' With no dot at all the gate is skipped and the request is sent. With a first dot but no
        ' second, the function returns "".
        If charIndex > 0 Then
            charIndex1 = InStr(charIndex + 1, CurrentDeviceFw, ".")
            If charIndex1 > 0 Then
                charIndex2 = InStr(charIndex1 + 1, CurrentDeviceFw, " ->")
                ' If " ->" is absent, charIndex2 is 0 and the length is negative, so Mid raises an
                ' error and the handler returns "". A non-numeric remainder makes CInt fail the
                ' same way.
                CurrentDeviceFw = Mid(CurrentDeviceFw, charIndex1 + 1, charIndex2 - charIndex1 - 1)
                CurrentDeviceFw = Replace(CurrentDeviceFw, ".", "")
                ' Below 115 the device is not asked. The reply is built locally, for example
                ' CharUsedForComm & "<IPA03,00" for position "3".
                If CInt(CurrentDeviceFw) < 115 Then
                    cmdIPAOLD = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & ",00"
                    Exit Function
                End If
            Else
                Exit Function
            End If

        End If

        'Dallo strumento con codice 05 arriva una risposta differente
        TxMessage = ""
        cmdIPAOLD = ""

        ' strPos is padded to two characters, so position "3" gives CharUsedForComm & "<IPA03".
        TxMessage = CharUsedForComm & "<IPA" & Right("00" & strPos, 2)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If

        StringReceived = RxMessage
        ' The six-character header, for example "IPA03:", must start the reply.
        If Mid(StringReceived, 1, 6) = "IPA" & Right("00" & strPos, 2) & ":" Then
            charIndex = InStr(StringReceived, ":")
            charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
            If charIndex1 > 0 Then
                strTemp = Mid(StringReceived, charIndex + 1)
                strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                strResult = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & "," & Trim(strTemp)
            Else
                strResult = ""
            End If
        Else
            strResult = ""
        End If

        RxMessage = ""
        cmdIPAOLD = strResult

        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' IPA read with a routed branch. Both branches apply the same firmware gate before sending
    ''' anything.
    ''' </summary>
    Private Function cmdIPA(ByVal strPos As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler
        Dim strResult As String

        Dim charIndex As Integer, charIndex1 As Integer, charIndex2 As Integer, strTemp As String
        Dim StringReceived As String, CurrentDeviceFw As String
        Dim oThread As Thread

        cmdIPA = ""
        If CallingFormName = "TCPIP" Then
            ' A cached privDeviceFw avoids a cmdVER round trip. " ->" is appended because the
            ' parsing below searches for that marker after the second dot.
            If privDeviceFw = "" Then
                CurrentDeviceFw = cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                CurrentDeviceFw = privDeviceFw & " ->"
            End If
            'Verifica se è possibile eseguire la programmazione
            If CurrentDeviceFw = "" Then
                Exit Function
            End If

            charIndex = InStr(CurrentDeviceFw, ".")
            If charIndex > 0 Then
                charIndex1 = InStr(charIndex + 1, CurrentDeviceFw, ".")
                If charIndex1 > 0 Then
                    charIndex2 = InStr(charIndex1 + 1, CurrentDeviceFw, " ->")
                    CurrentDeviceFw = Mid(CurrentDeviceFw, charIndex1 + 1, charIndex2 - charIndex1 - 1)
                    CurrentDeviceFw = Replace(CurrentDeviceFw, ".", "")
                    ' Same threshold as cmdIPAOLD: below 115 no IPA frame is sent and ",00" is
                    ' returned as the value.
                    If CInt(CurrentDeviceFw) < 115 Then
                        cmdIPA = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & ",00"
                        Exit Function
                    End If
                Else
                    Exit Function
                End If

            End If

            'Dallo strumento con codice 05 arriva una risposta differente
            TxMessage = ""
            cmdIPA = ""

            ' For example, destination "01" and position "3" give "C*SNG01" & CharUsedForComm &
            ' "<IPA03*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            oThread = New Thread(AddressOf ricevi)
            oThread.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If

            StringReceived = RxMessage

            ' Substring match on the routed header, for example "C*SNG01IPA03:".
            If InStr(StringReceived, "C*SNG" & DeviceDestination & "IPA" & Right("00" & strPos, 2) & ":") > 0 Then
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    strResult = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & "," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If

            RxMessage = ""
            cmdIPA = strResult
        Else
            ' The serial branch reads the version with an empty destination and source.
            If privDeviceFw = "" Then
                CurrentDeviceFw = cmdVER(CallingFormName, True, "", "")
            Else
                CurrentDeviceFw = privDeviceFw & " ->"
            End If
            'Verifica se è possibile eseguire la programmazione
            If CurrentDeviceFw = "" Then
                Exit Function
            End If

            charIndex = InStr(CurrentDeviceFw, ".")
            If charIndex > 0 Then
                charIndex1 = InStr(charIndex + 1, CurrentDeviceFw, ".")
                If charIndex1 > 0 Then
                    charIndex2 = InStr(charIndex1 + 1, CurrentDeviceFw, " ->")
                    CurrentDeviceFw = Mid(CurrentDeviceFw, charIndex1 + 1, charIndex2 - charIndex1 - 1)
                    CurrentDeviceFw = Replace(CurrentDeviceFw, ".", "")
                    ' Same local ",00" answer as the routed branch when the parsed version is
                    ' below 115.
                    If CInt(CurrentDeviceFw) < 115 Then
                        cmdIPA = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & ",00"
                        Exit Function
                    End If
                Else
                    Exit Function
                End If

            End If

            'Dallo strumento con codice 05 arriva una risposta differente
            TxMessage = ""
            cmdIPA = ""

            TxMessage = CharUsedForComm & "<IPA" & Right("00" & strPos, 2)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If

            StringReceived = RxMessage
            ' In the serial branch the reply must start with the header, for example "IPA03:".
            If Mid(StringReceived, 1, 6) = "IPA" & Right("00" & strPos, 2) & ":" Then
                charIndex = InStr(StringReceived, ":")
                charIndex1 = InStr(charIndex + 1, StringReceived, vbCrLf)
                If charIndex1 > 0 Then
                    strTemp = Mid(StringReceived, charIndex + 1)
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 5)
                    strResult = CharUsedForComm & "<IPA" & Right("00" & strPos, 2) & "," & Trim(strTemp)
                Else
                    strResult = ""
                End If
            Else
                strResult = ""
            End If

            RxMessage = ""
            cmdIPA = strResult
        End If
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Serial-only IPA write with the same firmware gate. strPos and strConfig are each padded to
    ''' two characters.
    ''' </summary>
    Private Function cmdIPAWOLD(ByVal strPos As String, ByVal strConfig As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler
        Dim strInitialBar As String, StringReceived As String, StringToCheck As String
        Dim isOKCreate As Boolean

        Dim charIndex As Integer, charIndex1 As Integer, charIndex2 As Integer, CurrentDeviceFw As String
        strInitialBar = ""
        isOKCreate = False
        StringToCheck = ""

        ' In this write, an empty version or a missing second dot exits before any return value is
        ' assigned.
        CurrentDeviceFw = cmdVER(CallingFormName, True, "", "")
        'Verifica se è possibile eseguire la programmazione
        If CurrentDeviceFw = "" Then
            Exit Function
        End If

        charIndex = InStr(CurrentDeviceFw, ".")
        If charIndex > 0 Then
            charIndex1 = InStr(charIndex + 1, CurrentDeviceFw, ".")
            If charIndex1 > 0 Then
                charIndex2 = InStr(charIndex1 + 1, CurrentDeviceFw, " ->")
                CurrentDeviceFw = Mid(CurrentDeviceFw, charIndex1 + 1, charIndex2 - charIndex1 - 1)
                CurrentDeviceFw = Replace(CurrentDeviceFw, ".", "")
                ' Below 115 the write is not sent at all, yet "IPAWOK" is returned.
                If CInt(CurrentDeviceFw) < 115 Then
                    cmdIPAWOLD = "IPAWOK"
                    Exit Function
                End If
            Else
                Exit Function
            End If

        End If

        TxMessage = ""
        cmdIPAWOLD = ""

        ' For example, position "3" and configuration "7" give CharUsedForComm & ">IPA0307".
        TxMessage = CharUsedForComm & ">IPA" & Right("00" & strPos, 2) & Right("00" & strConfig, 2)
        StringToCheck = "*!" & vbCrLf
        WriteSerial(CallingFormName)
        ' Like the QNM writes, this passes TAGSIZE to ReadSerial.
        If (ReadSerial(False, CallingFormName, TAGSIZE, StringToCheck) = False) Then
            Exit Function
        End If
        StringReceived = RxMessage
        isOKCreate = False

        ' The acknowledgement carries no position, so any "IPA:>*!"+CrLf counts as "IPAWOK".
        If InStr(StringReceived, "IPA:>*!" & vbCrLf) > 0 Then
            cmdIPAWOLD = "IPAWOK"
        Else
            cmdIPAWOLD = "IPAWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandler:
    End Function


End Class
