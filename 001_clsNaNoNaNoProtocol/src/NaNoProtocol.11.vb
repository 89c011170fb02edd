' Reads and writes phone-number slots (PHN-AT&Z), KF values and GD data on a device through text
' commands, and turns each reply into a short result string. Each method empties the outgoing
' buffer (TxMessage or TxMessageOUT), builds a command, sends it with WriteSerial or
' WriteModemGSM, reads the answer with ReadSerial or ReadModemGSM, and parses RxMessage or
' RxMessageOUT, which it empties once parsed. When CallingFormName is "TCPIP", the command is
' wrapped as "C*SNG" plus DeviceDestination and closed with "*!". In that case RxON is raised, a
' ricevi thread is started, and the method pumps UI events until RxON drops before reading. Any
' runtime error jumps to the method's closing label and returns whatever result had been assigned.
Option Strict Off
Option Explicit On


Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    '*************************************************************************************
    '   COSTANT
    '*************************************************************************************
#Region "Costants"

#End Region


    ''' <summary>
    ''' Reads the phone number at slot Position. If that read gives a usable answer and strNumTel is
    ''' not empty, it writes strNumTel to the same slot and returns the parsed write reply;
    ''' otherwise it returns the read result. The firmware version is always fetched through cmdVER
    ''' and only chooses the last argument given to ReadSerial.
    ''' </summary>
    Private Function cmdPHN_AT_ZOLD(ByVal Position As Integer, ByVal strNumTel As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo L1
        Dim strFirmVer As String, i As Integer
        Dim j As Integer, k As Integer
        Dim strOutCurrDate As String, strOutCurrTime As String
        Dim r As String

        Dim RisRx As String

        strFirmVer = ""
        ' This default is kept when the version reply holds no dot at all; it is replaced below
        ' once a version field is found.
        strOutCurrTime = "0" & vbCr
        strFirmVer = cmdVER(CommType, True, "", "")
        If strFirmVer <> "" Then
            j = InStr(strFirmVer, ".")
            If j > 0 Then
                k = InStr(j + 1, strFirmVer, ".")
                ' With a single dot there is no field to compare, so the method returns Nothing
                ' before sending any command.
                If k <= 0 Then
                    Exit Function
                End If
                i = InStr(k + 1, strFirmVer, " ->")
                strFirmVer = Mid(strFirmVer, k + 1, i - k - 1)
                strFirmVer = Replace(strFirmVer, ".", "")
                ' A non-numeric field makes CInt raise an error, and the handler returns with no
                ' command sent. Versions at or above CnstIntFwNewVersion give ReadSerial "=*!"
                ' plus a newline instead of "0" plus a carriage return.
                If CInt(strFirmVer) >= CnstIntFwNewVersion Then
                    strOutCurrTime = "=*!" & vbNewLine
                Else
                    strOutCurrTime = "0" & vbCr
                End If


            End If

            TxMessage = ""
            ' Set before the exchange, so a failed read returns an empty string; only the version
            ' checks above can leave the result as Nothing.
            cmdPHN_AT_ZOLD = ""

            'STEP 1: Read Phone Number
            TxMessage = CharUsedForComm & "=PHN-AT&Z" & Position & "="
            ' WriteSerial takes no message argument, so TxMessage must hold the command before
            ' this call; a failed ReadSerial ends the method.
            Call WriteSerial(CallingFormName)
            If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
            'get the received message locally
            r = RxMessage
            ' A reply that starts with the tag yields the text between the first CRLF and the next
            ' CR. For "PHN:=*!" & vbCrLf & "0123" & vbCr: j = 8, k = 14, and the length
            ' Len(r)-(j+2)-(Len(r)-k) reduces to k-j-2 = 4, giving "0123".
            If Mid(r, 1, 7) = "PHN:=*!" Then
                j = InStr(1, r, vbCrLf)
                k = InStr(j + 1, r, Chr(13))
                If k > 0 Then
                    strOutCurrDate = Mid(r, j + 2, Len(r) - (j + 2) - (Len(r) - k))
                    ' A candidate counts only if it contains a "0" character; otherwise the result
                    ' is empty and the write step is skipped.
                    If InStr(strOutCurrDate, "0") > 0 Then
                        RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
            ElseIf InStr(r, "PHN:=*!") > 0 Then
                ' If the tag appears later in the reply, everything before the first carriage
                ' return is kept, including the tag and any text before it.
                j = 1
                k = InStr(j + 1, r, Chr(13))
                If k > 0 Then
                    strOutCurrDate = Mid(r, j, k - j)
                    If InStr(strOutCurrDate, "0") > 0 Then
                        RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If

            Me.RxMessage = ""

            'STEP 2: Write Phone Number
            If RisRx <> "" And strNumTel <> "" Then
                ' The write step targets the same slot, puts strNumTel after "=", and parses the
                ' reply with the same two rules as the read.
                Me.TxMessage = ""
                cmdPHN_AT_ZOLD = ""
                TxMessage = CharUsedForComm & "=PHN-AT&Z" & Position & "=" & strNumTel
                Call WriteSerial(CallingFormName)
                If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
                'get the received message locally
                r = RxMessage

                If Mid(r, 1, 7) = "PHN:=*!" Then
                    j = InStr(1, r, vbCrLf)
                    k = InStr(j + 1, r, Chr(13))
                    If k > 0 Then
                        strOutCurrDate = Mid(r, j + 2, Len(r) - (j + 2) - (Len(r) - k))
                        If InStr(strOutCurrDate, "0") > 0 Then
                            RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                        Else : RisRx = ""
                        End If
                    Else : RisRx = ""
                    End If
                ElseIf InStr(r, "PHN:=*!") > 0 Then
                    j = 1
                    k = InStr(j + 1, r, Chr(13))
                    If k > 0 Then
                        strOutCurrDate = Mid(r, j, k - j)
                        If InStr(strOutCurrDate, "0") > 0 Then
                            RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                        Else : RisRx = ""
                        End If
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If

                Me.RxMessage = ""
                ' The write reply, not the read reply, is returned. It is empty when the reply
                ' matched neither form or held no "0".
                cmdPHN_AT_ZOLD = RisRx
                Exit Function
            End If
            Me.RxMessage = ""
            ' This is reached when the write step is skipped, so the read result is what the
            ' caller gets.
            cmdPHN_AT_ZOLD = RisRx
        End If
L1:
    End Function

''' <summary>
''' Runs the same read-then-write sequence as cmdPHN_AT_ZOLD, with two differences. A version cached
''' in privDeviceFw is used instead of calling cmdVER, and a "TCPIP" caller gets wrapped commands
''' and a background receiver. When the version must be fetched on that path, DeviceDestination and
''' DeviceSource are handed to cmdVER.
''' </summary>
Private Function cmdPHN_AT_Z(ByVal Position As Integer, ByVal strNumTel As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
    On Error GoTo L1

    Dim strFirmVer As String
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim strOutCurrDate As String
    Dim strOutCurrTime As String
    Dim r As String

    Dim RisRx As String

    strFirmVer = ""
    strOutCurrTime = "0" & vbCr

    If CallingFormName = "TCPIP" Then

        ' The cached version gets " ->" appended so that the parsing below, which looks for that
        ' marker, treats it like a cmdVER reply.
        If privDeviceFw = "" Then
            strFirmVer = cmdVER(CommType, True, DeviceDestination, DeviceSource)
        Else : strFirmVer = privDeviceFw & " ->"
        End If
        If strFirmVer <> "" Then
            j = InStr(strFirmVer, ".")
            If j > 0 Then
                k = InStr(j + 1, strFirmVer, ".")
                If k <= 0 Then
                    Exit Function
                End If
                i = InStr(k + 1, strFirmVer, " ->")
                strFirmVer = Mid(strFirmVer, k + 1, i - k - 1)
                strFirmVer = Replace(strFirmVer, ".", "")
                If CInt(strFirmVer) >= CnstIntFwNewVersion Then
                    strOutCurrTime = "=*!" & vbNewLine
                Else
                    strOutCurrTime = "0" & vbCr
                End If


            End If

            TxMessage = ""
            cmdPHN_AT_Z = ""

            ' TCPIP framing puts "C*SNG" plus DeviceDestination before the command and "*!" after
            ' it. The read request has nothing between "=" and "*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=" & "*!"

            ' RxON is raised before the write, and the loop below spins until it is False. Nothing
            ' in this method lowers it, so it must be cleared elsewhere, such as by the ricevi
            ' thread started below, for the loop to end.
            RxON = True

            Call WriteSerial(CallingFormName)

            Dim th As New Threading.Thread(AddressOf ricevi)
            ' ricevi gets "*!" plus a newline as its start argument, the same string the KF
            ' methods pass to ReadSerial.
            th.Start("*!" & vbNewLine)

            ' DoEvents keeps the window responsive while waiting; each pass sleeps 200 ms, so the
            ' exit can trail the change of RxON by up to that long.
            Do While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
            'get the received message locally
            r = RxMessage

            ' Only the tag-anywhere form is accepted here. The kept text runs from the start of
            ' the reply to the first carriage return and must contain a "0".
            If InStr(r, "PHN:=*!") > 0 Then
                j = 1
                k = InStr(j + 1, r, Chr(13))
                If k > 0 Then
                    strOutCurrDate = Mid(r, j, k - j)
                    If InStr(strOutCurrDate, "0") > 0 Then
                        RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If

            Me.RxMessage = ""

            'STEP 2: Write Phone Number
            If RisRx <> "" And strNumTel <> "" Then
                Me.TxMessage = ""
                cmdPHN_AT_Z = ""
                ' The write request places strNumTel between "=" and the closing "*!".
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=" & strNumTel & "*!"

                RxON = True

                Call WriteSerial(CallingFormName)

                ' A new receiver thread is started for the second exchange, after RxON was raised
                ' again above.
                Dim th1 As New Threading.Thread(AddressOf ricevi)
                th1.Start("*!" & vbNewLine)

                Do While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                Loop

                If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
                'get the received message locally
                r = RxMessage
                If InStr(r, "PHN:=*!") > 0 Then
                    j = 1
                    k = InStr(j + 1, r, Chr(13))
                    If k > 0 Then
                        strOutCurrDate = Mid(r, j, k - j)
                        If InStr(strOutCurrDate, "0") > 0 Then
                            RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                        Else : RisRx = ""
                        End If
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
                Me.RxMessage = ""
                ' The write reply is returned even when it parses to empty.
                cmdPHN_AT_Z = RisRx
                Exit Function
            End If
            Me.RxMessage = ""
            cmdPHN_AT_Z = RisRx

        End If


    Else
        ' The non-TCPIP path sends unwrapped commands, starts no receiver thread and accepts both
        ' reply forms. It matches cmdPHN_AT_ZOLD except for the cached firmware version.
        If privDeviceFw = "" Then
            strFirmVer = cmdVER(CommType, True, "", "")
        Else : strFirmVer = privDeviceFw & " ->"
        End If
        If strFirmVer <> "" Then
            j = InStr(strFirmVer, ".")
            If j > 0 Then
                k = InStr(j + 1, strFirmVer, ".")
                If k <= 0 Then
                    Exit Function
                End If
                i = InStr(k + 1, strFirmVer, " ->")
                strFirmVer = Mid(strFirmVer, k + 1, i - k - 1)
                strFirmVer = Replace(strFirmVer, ".", "")
                If CInt(strFirmVer) >= CnstIntFwNewVersion Then
                    strOutCurrTime = "=*!" & vbNewLine
                Else
                    strOutCurrTime = "0" & vbCr
                End If


            End If

            TxMessage = ""
            cmdPHN_AT_Z = ""

            'STEP 1: Read Phone Number
            TxMessage = CharUsedForComm & "=PHN-AT&Z" & Position & "="
            Call WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
            'get the received message locally
            r = RxMessage

            If Mid(r, 1, 7) = "PHN:=*!" Then
                j = InStr(1, r, vbCrLf)
                k = InStr(j + 1, r, Chr(13))
                If k > 0 Then
                    strOutCurrDate = Mid(r, j + 2, Len(r) - (j + 2) - (Len(r) - k))
                    If InStr(strOutCurrDate, "0") > 0 Then
                        RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
            ElseIf InStr(r, "PHN:=*!") > 0 Then
                j = 1
                k = InStr(j + 1, r, Chr(13))
                If k > 0 Then
                    strOutCurrDate = Mid(r, j, k - j)
                    If InStr(strOutCurrDate, "0") > 0 Then
                        RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If

            Me.RxMessage = ""

            'STEP 2: Write Phone Number
            If RisRx <> "" And strNumTel <> "" Then
                Me.TxMessage = ""
                cmdPHN_AT_Z = ""
                TxMessage = CharUsedForComm & "=PHN-AT&Z" & Position & "=" & strNumTel
                Call WriteSerial(CallingFormName)

                If Not ReadSerial(False, CallingFormName, TAGSIZE, strOutCurrTime) Then Exit Function
                'get the received message locally
                r = RxMessage

                If Mid(r, 1, 7) = "PHN:=*!" Then
                    j = InStr(1, r, vbCrLf)
                    k = InStr(j + 1, r, Chr(13))
                    If k > 0 Then
                        strOutCurrDate = Mid(r, j + 2, Len(r) - (j + 2) - (Len(r) - k))
                        If InStr(strOutCurrDate, "0") > 0 Then
                            RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                        Else : RisRx = ""
                        End If
                    Else : RisRx = ""
                    End If
                ElseIf InStr(r, "PHN:=*!") > 0 Then
                    j = 1
                    k = InStr(j + 1, r, Chr(13))
                    If k > 0 Then
                        strOutCurrDate = Mid(r, j, k - j)
                        If InStr(strOutCurrDate, "0") > 0 Then
                            RisRx = CharUsedForComm & "=PHN-AT&Z," & strOutCurrDate
                        Else : RisRx = ""
                        End If
                    Else : RisRx = ""
                    End If
                Else : RisRx = ""
                End If

                Me.RxMessage = ""
                cmdPHN_AT_Z = RisRx
                Exit Function
            End If
            Me.RxMessage = ""
            cmdPHN_AT_Z = RisRx
        End If
    End If

L1:
End Function
''' <summary>
''' Reads KF value strFun and returns "KF," plus the four characters after the reply's first colon,
''' or an empty string. The first five reply characters must equal "KF" &amp; strFun &amp; ":", so
''' only a two-character strFun can match; "KF01:ABCD" &amp; vbCrLf yields "KF,ABCD".
''' </summary>
Private Function cmdKFOLD(ByVal strFun As String, Optional ByVal CallingFormName As String = "") As String
    On Error GoTo L0

    'Set command to send
    Me.TxMessage = ""
    ' Cleared before sending, so a failed read returns "" rather than Nothing.
    cmdKFOLD = ""
    TxMessage = CharUsedForComm & "<KF" & strFun
    Call WriteSerial(CallingFormName)

    ' ReadSerial gets 0 and "*!" plus a newline, where the PHN methods pass TAGSIZE and a
    ' firmware-dependent string.
    If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function

    Dim j As Integer, k As Integer, strOutCurrDate As String
    'get the received message locally
    Dim r As String
    r = RxMessage
    Dim RisRx As String

    If Mid(r, 1, 5) = "KF" & strFun & ":" Then
        j = InStr(r, ":")
        k = InStr(j + 1, r, vbCrLf)
        ' A CRLF only has to exist after the colon; the value is always four characters, whatever
        ' the real value length.
        If k > 0 Then
            strOutCurrDate = Mid(r, j + 1, 4)
            RisRx = "KF," & strOutCurrDate
        Else : RisRx = ""
        End If
    Else : RisRx = ""
    End If

    Me.RxMessage = ""
    cmdKFOLD = RisRx
L0:
End Function

    '*************************************************************************************************
    'cmdKF Internal goes to read  value  in internal format  FFFF,FFFF,FFFF.....,FFFF,IIII....IIIIIIII
    '*************************************************************************************************
    Private Function cmdKF(ByVal strFun As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo L0

        ' The TCPIP path wraps the request in "C*SNG" plus DeviceDestination and "*!", and waits
        ' on RxON and ricevi as cmdPHN_AT_Z does. The other path runs the same exchange as
        ' cmdKFOLD.
        If CallingFormName = "TCPIP" Then

            Dim j As Integer, k As Integer, strOutCurrDate As String
            'get the received message locally
            Dim r As String

            'Set command to send
            Me.TxMessage = ""
            cmdKF = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<KF" & strFun & "*!"

            RxON = True

            Call WriteSerial(CallingFormName)

            Dim th As New Threading.Thread(AddressOf ricevi)
            th.Start("*!" & vbNewLine)

            Do While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function


            r = RxMessage
            Dim RisRx As String

            ' The wrapped tag may sit anywhere in the reply, but j is the first colon of the whole
            ' reply, and the four characters taken follow that colon.
            If InStr(r, "C*SNG" & DeviceDestination & "KF" & strFun & ":") > 0 Then
                j = InStr(r, ":")
                k = InStr(j + 1, r, vbCrLf)
                If k > 0 Then
                    strOutCurrDate = Mid(r, j + 1, 4)
                    RisRx = "KF," & strOutCurrDate
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If
            Me.RxMessage = ""
            cmdKF = RisRx

        Else

            Dim j As Integer, k As Integer, strOutCurrDate As String
            'get the received message locally
            Dim r As String

            'Set command to send
            Me.TxMessage = ""
            cmdKF = ""
            TxMessage = CharUsedForComm & "<KF" & strFun
            Call WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function


            r = RxMessage
            Dim RisRx As String

            If Mid(r, 1, 5) = "KF" & strFun & ":" Then
                j = InStr(r, ":")
                k = InStr(j + 1, r, vbCrLf)
                If k > 0 Then
                    strOutCurrDate = Mid(r, j + 1, 4)
                    RisRx = "KF," & strOutCurrDate
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If
            Me.RxMessage = ""
            cmdKF = RisRx

        End If

L0:
    End Function

    '*************************************************************************************************
    'cmdKFRemote Internal goes to read  value in internal format  FFFF,FFFF,FFFF.....,FFFF,IIII....IIIIIIII
    '*************************************************************************************************
Private Function cmdKFRemote(ByVal strFun As String, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
    ' Reads KF value strFun through the GSM modem, using TxMessageOUT and RxMessageOUT instead of
    ' the serial buffers. It returns "KF," plus the reply value, or an empty string.
    On Error GoTo L0
    Dim iNumRetry As Long
    Dim j As Integer, k As Integer
    Dim strOutCurrDate As String
    'get the received message locally
    Dim r As String, Num As Integer

    'Set command to send
    Dim RisRx As String


    ' Num is 6 for scheduled calls and 3 otherwise, and is passed as ReadModemGSM's first
    ' argument.
    If FromScheduling = True Then
        Num = 6
    Else
        Num = 3
    End If
    iNumRetry = 0

    'Set command to send

    Do
        ' An interactive call makes one attempt and returns "" if the read fails. A scheduled call
        ' retries both failed reads and replies lacking the echoed command, and both kinds count
        ' toward one limit of six. Six failed reads return ""; after six echo-less replies the
        ' loop ends and the parse below finds no echo, so the result is still empty.
        Me.TxMessageOUT = ""
        cmdKFRemote = ""
        TxMessageOUT = CharUsedForComm & "<KF" & strFun

        ' The command is followed by CR and LF before it is handed to the modem.
        Call WriteModemGSM(TxMessageOUT & Chr(13) & Chr(10), CallingFormName)

        If Not ReadModemGSM(Num, False, CallingFormName, 0, "*!" & vbNewLine) Then
            If FromScheduling = True Then
                iNumRetry = iNumRetry + 1
                If iNumRetry >= 6 Then
                    Exit Function
                End If
                Me.RxMessageOUT = ""
            Else : Exit Function
            End If
        Else
            If FromScheduling = True Then
                If InStr(1, RxMessageOUT, CharUsedForComm & "<KF") > 0 Then
                    ' In scheduled mode a reply without the echoed command counts as a failed try.
                    ' When the echo is found, the reply is cut to start where
                    ' the echo begins.
                    Me.RxMessageOUT = Mid(Me.RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<KF"))
                    Exit Do
                Else
                    iNumRetry = iNumRetry + 1
                    If iNumRetry >= 6 Then
                        Exit Do
                    End If
                End If
            Else : Exit Do
            End If

        End If
    Loop


    r = RxMessageOUT

    ' The reply must begin with the echoed request; the four-character compare can match only when
    ' CharUsedForComm is one character. The value runs from position 14 to the next CRLF: with
    ' that CRLF at 20, Mid(r, 14, 6) takes six characters.
    If Mid(r, 1, 4) = CharUsedForComm & "<KF" Then
        j = 13
        k = InStr(j + 1, r, vbCrLf)
        If k > 0 Then
            strOutCurrDate = Mid(r, j + 1, k - j - 1)
            RisRx = "KF," & strOutCurrDate
        Else : RisRx = ""
        End If
    Else : RisRx = ""
    End If

    Me.RxMessageOUT = ""
    cmdKFRemote = RisRx

L0:
End Function


''' <summary>
''' Writes strPos to KF value strFun. It returns "KFWOK" when the reply begins with the expected
''' acknowledgement, "KFWKO" for any other reply, and an empty string when the read fails.
''' </summary>
Private Function cmdKFWOLD(ByVal strFun As String, ByVal strPos As String, Optional ByVal CallingFormName As String = "") As String
    On Error GoTo L0
    'Set command to send
    Me.TxMessage = ""
    cmdKFWOLD = ""
    TxMessage = CharUsedForComm & ">KF" & strFun & strPos
    Call WriteSerial(CallingFormName)

    If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function

    Dim r As String, RisRx As String
    'get the received message locally
    r = RxMessage

    ' The first TAGSIZE characters are compared with "KF" & strFun & ":>*!" & vbCrLf, so a match
    ' needs TAGSIZE to equal that length, for example 10 with a two-character strFun.
    If Mid(r, 1, TAGSIZE) = "KF" & strFun & ":>*!" & vbCrLf Then
        RisRx = "KFWOK"
    Else : RisRx = "KFWKO"
    End If
    Me.RxMessage = ""
    cmdKFWOLD = RisRx

L0:
End Function

    '*************************************************************************************************
    'cmdKFW Internal goes to write  value  in internal format  FFFF,FFFF,FFFF.....,FFFF,IIII....IIIIIIII
    '*************************************************************************************************
    Private Function cmdKFW(ByVal strFun As String, ByVal strPos As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo L0
        ' Runs the same write exchange as cmdKFWOLD. For TCPIP the request is wrapped and awaited
        ' through RxON and ricevi, and the acknowledgement, with its C*SNG prefix, may appear
        ' anywhere in the reply.
        If CallingFormName = "TCPIP" Then

            Dim r As String, RisRx As String

            'Set command to send
            Me.TxMessage = ""
            cmdKFW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">KF" & strFun & strPos & "*!"

            RxON = True

            Call WriteSerial(CallingFormName)

            Dim th As New Threading.Thread(AddressOf ricevi)
            th.Start("*!" & vbNewLine)

            Do While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function
            'get the received message locally
            r = RxMessage

            ' No CRLF is required after "*!" here, unlike the fixed-length compare on the other
            ' path.
            If InStr(r, "C*SNG" & DeviceDestination & "KF" & strFun & ":>*!") > 0 Then
                RisRx = "KFWOK"
            Else : RisRx = "KFWKO"
            End If
            Me.RxMessage = ""
            cmdKFW = RisRx
        Else

            Dim r As String, RisRx As String

            'Set command to send
            Me.TxMessage = ""
            cmdKFW = ""
            TxMessage = CharUsedForComm & ">KF" & strFun & strPos
            Call WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbNewLine) Then Exit Function
            'get the received message locally
            r = RxMessage

            If Mid(r, 1, TAGSIZE) = "KF" & strFun & ":>*!" & vbCrLf Then
                RisRx = "KFWOK"
            Else : RisRx = "KFWKO"
            End If
            Me.RxMessage = ""
            cmdKFW = RisRx

        End If
L0:
    End Function
    ''' <summary>
    ''' Writes strPos to KF value strFun through the GSM modem, with the same Num and failed-read
    ''' retry rules as cmdKFRemote. Any reply that is read ends the loop, because this method makes
    ''' no echo check.
    ''' </summary>
    Private Function cmdKFWRemote(ByVal strFun As String, ByVal strPos As String, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo L0
        Dim iNumRetry As Long
        Dim r As String, Num As Integer, RisRx As String

        If FromScheduling = True Then
            Num = 6
        Else
            Num = 3
        End If

        iNumRetry = 0
        Do
            'Set command to send
            Me.TxMessageOUT = ""
            cmdKFWRemote = ""
            TxMessageOUT = CharUsedForComm & ">KF" & strFun & strPos

            Call WriteModemGSM(TxMessageOUT & Chr(13) & Chr(10), CallingFormName)

            If Not ReadModemGSM(Num, False, CallingFormName, 0, "*!" & vbNewLine) Then
                If FromScheduling = True Then
                    iNumRetry = iNumRetry + 1
                    If iNumRetry >= 6 Then
                        Exit Function
                    End If
                    Me.RxMessageOUT = ""
                Else : Exit Function
                End If
            Else
                Exit Do
            End If
        Loop

        'get the received message locally
        r = RxMessageOUT

        ' Success needs the echo at the start, a second CRLF after the first, and "KF:Updated"
        ' anywhere in the reply. Every other outcome gives an empty string, never "KFWKO".
        If Mid(r, 1, 4) = CharUsedForComm & ">KF" Then
            Dim PosF As Integer
            Dim PosS As Integer
            Dim strOutCurrDate As String

            'PosFirst
            PosF = InStr(1, r, Chr(13) & Chr(10))
            ' The second search starts just past the first CRLF; when no CRLF exists, PosF is 0
            ' and the search starts at position 2.
            PosS = InStr(PosF + 2, r, Chr(13) & Chr(10))
            If PosS > 0 Then
                strOutCurrDate = Mid(r, PosF)
                If InStr(r, "KF:Updated") > 0 Then
                    RisRx = "KFWOK"
                Else : RisRx = ""
                End If
            Else : RisRx = ""
            End If
        Else : RisRx = ""
        End If

        Me.RxMessageOUT = ""
        cmdKFWRemote = RisRx


L0:
    End Function

    ''' <summary>
    ''' Sends "&lt;GD" with strFun, strAddress, a comma and strNumData, and returns "GD," plus
    ''' everything after the reply's first colon, or an empty string.
    ''' </summary>
    Private Function cmdGDOLD(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo L0
        'Command GD address
        Dim j As Integer, k As Integer
        Dim strOutCurrDate As String
        'Set command to send
        Me.TxMessage = ""
        cmdGDOLD = ""
        TxMessage = CharUsedForComm & "<GD" & strFun & strAddress & "," & strNumData
        Call WriteSerial(CallingFormName)
        ' ReadSerial gets 3 here, where the KF reads pass 0 and the PHN methods pass TAGSIZE.
        If Not ReadSerial(False, CallingFormName, 3, "*!" & vbNewLine) Then Exit Function

        'get the received message locally
        Dim r As String
        r = RxMessage
        Dim RisRx As String

        ' The four-character compare means only a one-character strFun can match. A CRLF must
        ' follow the colon, and the result runs to the end of the reply, keeping that CRLF:
        ' "GDA:12,34" & vbCrLf gives "GD,12,34" & vbCrLf.
        If Mid(r, 1, 4) = "GD" & strFun & ":" Then
            j = InStr(r, ":")
            k = InStr(j + 1, r, vbCrLf)
            If k > 0 Then
                strOutCurrDate = Mid(r, j + 1)
                RisRx = "GD," & strOutCurrDate
            Else : RisRx = ""
            End If
        Else : RisRx = ""
        End If

        Me.RxMessage = ""
        cmdGDOLD = RisRx

L0:
    End Function



End Class
