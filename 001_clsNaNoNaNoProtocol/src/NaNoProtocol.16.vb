' Sends the IPA, ITR, ITRW and UTR commands to a device and turns each reply into a short result
' string. Every method first gets a firmware version string, either the cached privDeviceFw or a
' fresh cmdVER call. It parses the number after the second dot and sends nothing when that number
' is below 115. For a TCPIP caller the frame is wrapped as "C*SNG" plus destination and a trailing
' "*!", and the wait runs on a background ricevi thread while the UI keeps pumping messages.
' Otherwise it writes the frame and reads the reply directly, ending at "*!" CRLF.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Inherits Object
    Implements _NaNoProtocol

#Region "IPA"

    ''' <summary>
    ''' Writes the two-digit IPA position and configuration values and returns "IPAWOK" or "IPAWKO".
    ''' It returns "" when the version string is empty, has one dot only, or a step raises an error.
    ''' Firmware below 115 returns "IPAWOK" without sending anything.
    ''' </summary>
    Private Function cmdIPAW(ByVal strPos As String, ByVal strConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' Any runtime error, such as a negative Mid length or a non-numeric CInt, jumps to the
        ' label at the end, which returns Stato.
        On Error GoTo ErrorGestitoCmdIPAW

        Dim Stato As String = ""

        Dim Ack As Boolean

        Dim tmpRet As String
        Dim temp As String
        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer

        Ack = False
        tmpRet = ""
        Stato = ""

        ' The literal "TCPIP" picks the framed, threaded exchange; any other caller name,
        ' including the default "", uses the direct serial exchange.
        If CallingFormName = "TCPIP" Then
            ' The cached version is used when present, so cmdVER runs only while privDeviceFw is
            ' still empty.
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                ' Appending " ->" gives the cached value the end marker that the parser below
                ' looks for.
                verret = privDeviceFw & " ->"
            End If
            If verret <> "" Then
                ' Worked example: for "1.0.1.1.5 ->" the dots are at 2 and 4 and " ->" is at 10,
                ' so Mid takes "1.1.5" and Replace gives 115. If the string has no dot at all,
                ' this check is skipped and the command is still sent.
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        ' If " ->" is missing, f3 is 0 and the length is negative, so Mid raises
                        ' an error that goes to the handler.
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdIPAW = "IPAWOK"
                            Exit Function
                        End If
                    Else
                        ' A version with only one dot ends here with Stato, which is still "".
                        cmdIPAW = Stato
                        Exit Function
                    End If
                End If
                TxMessage = ""
                Stato = ""
                ' Right("00" & x, 2) keeps exactly two characters: "3" becomes "03" and "123"
                ' becomes "23".
                Me.TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">IPA" & Right("00" & strPos, 2) & Right("00" & strConfig, 2) & "*!"

                tmpRet = "*!" & vbCrLf
                ' RxON is raised before writing, so the wait loop below cannot see a stale False.
                RxON = True
                Me.WriteSerial(CallingFormName)

                ' The thread gets the terminator it waits for as its start argument.
                Dim RxThread As New Thread(AddressOf ricevi)
                RxThread.Start("*!" & vbCrLf)

                ' DoEvents keeps the form responsive while this loop polls every 200 ms. The loop
                ' ends only when RxON turns False.
                While RxON
                    Application.DoEvents()
                    Thread.Sleep(200)
                End While

                ' ReadSerial is still called after the thread finishes; if it reports False, the
                ' result is Stato ("").
                If Me.ReadSerial(False, CallingFormName, TAGSIZE, tmpRet) = False Then
                    cmdIPAW = Stato
                    Exit Function
                End If

                temp = RxMessage
                Ack = False

                ' The acknowledgement must echo the same destination, so a reply from another node
                ' counts as "IPAWKO".
                If InStr(temp, "C*SNG" & DeviceDestination & "IPA:>*!") > 0 Then
                    cmdIPAW = "IPAWOK"
                Else
                    cmdIPAW = "IPAWKO"
                End If

                RxMessage = ""
                ' Exit Function skips the error label, which would otherwise overwrite the result
                ' with Stato.
                Exit Function
            End If
        Else

            ' The serial path sends empty destination and source values to cmdVER.
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, "", "")
            Else
                verret = privDeviceFw & " ->"
            End If
            If verret <> "" Then
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdIPAW = "IPAWOK"
                            Exit Function
                        End If
                    Else
                        cmdIPAW = Stato
                        Exit Function
                    End If
                End If
                TxMessage = ""
                Stato = ""
                ' Serial frames carry neither the "C*SNG" prefix nor the trailing "*!".
                TxMessage = CharUsedForComm & ">IPA" & Right("00" & strPos, 2) & Right("00" & strConfig, 2)
                tmpRet = "*!" & vbCrLf
                Me.WriteSerial(CallingFormName)
                If Me.ReadSerial(False, CallingFormName, TAGSIZE, tmpRet) = False Then
                    cmdIPAW = Stato
                    Exit Function
                End If
                temp = RxMessage
                Ack = False
                ' On the serial path the acknowledgement must include the CRLF as well as
                ' "IPA:>*!".
                If InStr(temp, "IPA:>*!" & vbCrLf) > 0 Then
                    cmdIPAW = "IPAWOK"
                Else
                    cmdIPAW = "IPAWKO"
                End If
                RxMessage = ""
                ' Execution falls through into the error label, so the result is copied into Stato
                ' to survive the final assignment.
                Stato = cmdIPAW
            End If

        End If
' Reached both on errors and on normal fall-through; in either case the function returns whatever
' Stato holds at that point.
ErrorGestitoCmdIPAW:
        cmdIPAW = Stato
    End Function

#End Region

#Region "ITR"

    ''' <summary>
    ''' Reads one ITR entry over the serial link only, always asking cmdVER for the version instead
    ''' of using the cache. It returns the echoed command plus the value, or "" on any mismatch.
    ''' </summary>
    Private Function cmdITROLD(ByVal strPos As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorGestitoCmdITROLD

        Dim Stato As String = ""

        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer
        Dim temp As String

        ' The version check below matches cmdITR's, except that firmware below 115 returns ""
        ' here.
        verret = Me.cmdVER(CallingFormName, True, "", "")
        If verret <> "" Then
            f1 = InStr(verret, ".")
            If f1 > 0 Then
                f2 = InStr(f1 + 1, verret, ".")
                If f2 > 0 Then
                    f3 = InStr(f2 + 1, verret, " ->")
                    temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                    temp = Replace(temp, ".", "")
                    If CInt(temp) < 115 Then
                        cmdITROLD = Stato
                        Exit Function
                    End If
                Else
                    cmdITROLD = Stato
                    Exit Function
                End If
            End If

            TxMessage = ""
            Stato = ""
            ' "<ITR" with a two-digit position is a read request, while ">ITR" in cmdITRW writes.
            TxMessage = CharUsedForComm & "<ITR" & Right("00" & strPos, 2)

            Me.WriteSerial(CallingFormName)
            ' The 0 in place of TAGSIZE is passed to ReadSerial along with the "*!" CRLF
            ' terminator.
            If Me.ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                cmdITROLD = Stato
                Exit Function
            End If
            Dim temp1 As String
            temp = RxMessage
            ' The reply must start with "ITR", the same two-digit position and a colon, six
            ' characters in all.
            If Mid(temp, 1, 6) = "ITR" & Right("00" & strPos, 2) & ":" Then
                f1 = InStr(temp, ":")
                f2 = InStr(f1 + 1, temp, vbCrLf)
                If f2 > 0 Then
                    ' Takes everything after the first colon in the reply.
                    temp1 = Mid(temp, f1 + 1)
                    ' Drops the final five characters, which include the four-character "*!" CRLF
                    ' terminator; a tail shorter than five characters makes Mid raise an error,
                    ' which goes to the handler.
                    temp1 = Mid(temp1, 1, Len(temp1) - 5)
                    temp1 = Trim(temp1)
                    ' The result has the form CharUsedForComm & "<ITR03," & value, with the
                    ' position echoed back in front of the value.
                    cmdITROLD = CharUsedForComm & "<ITR" & Right("00" & strPos, 2) & "," & temp1
                Else
                    cmdITROLD = ""
                End If
            Else
                cmdITROLD = ""
            End If
            RxMessage = ""

            ' Needed because execution falls through into the label that returns Stato.
            Stato = cmdITROLD
        End If

ErrorGestitoCmdITROLD:
        cmdITROLD = Stato
    End Function

    ''' <summary>
    ''' Reads the value stored at ITR position strPos and returns CharUsedForComm &amp; "&lt;ITRnn,"
    ''' plus the trimmed value. It returns "" when the firmware is below 115, the reply does not
    ''' match, or an error occurs.
    ''' </summary>
    Private Function cmdITR(ByVal strPos As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorGestitoCmdITR

        Dim Stato As String = ""

        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer
        Dim temp As String
        Dim temp1 As String

        ' The two branches differ in framing, in the threaded wait, and in how the reply header is
        ' matched.
        If CallingFormName = "TCPIP" Then
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                verret = privDeviceFw & " ->"
            End If
            If verret <> "" Then
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdITR = Stato
                            Exit Function
                        End If
                    Else
                        cmdITR = Stato
                        Exit Function
                    End If
                End If

                TxMessage = ""
                Stato = ""
                ' The read request is framed like the other TCPIP commands: "C*SNG", destination,
                ' command, "*!".
                Me.TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<ITR" & Right("00" & strPos, 2) & "*!"

                RxON = True
                Me.WriteSerial(CallingFormName)

                Dim RxThread As New Thread(AddressOf ricevi)
                RxThread.Start("*!" & vbCrLf)

                While RxON
                    Application.DoEvents()
                    Thread.Sleep(200)
                End While

                ' Unlike the TCPIP path of cmdIPAW, this read passes 0 instead of TAGSIZE.
                If Me.ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                    cmdITR = Stato
                    Exit Function
                End If

                temp = RxMessage

                ' The framed reply may contain other text before the header, so InStr searches the
                ' whole reply rather than only its start.
                If InStr(temp, "C*SNG" & DeviceDestination & "ITR" & Right("00" & strPos, 2) & ":") > 0 Then
                    ' The first colon sits after "C*SNG" + destination + "ITRnn", so the value
                    ' starts right after it.
                    f1 = InStr(temp, ":")
                    f2 = InStr(f1 + 1, temp, vbCrLf)
                    If f2 > 0 Then
                        temp1 = Mid(temp, f1 + 1)
                        temp1 = Mid(temp1, 1, Len(temp1) - 5)
                        temp1 = Trim(temp1)
                        cmdITR = CharUsedForComm & "<ITR" & Right("00" & strPos, 2) & "," & temp1
                    Else
                        cmdITR = ""
                    End If
                Else
                    cmdITR = ""
                End If
                RxMessage = ""
                ' Exit Function keeps the error label from replacing the parsed result with Stato.
                Exit Function
            End If
        Else
            ' The serial path is the same exchange as cmdITROLD, except that it uses the cached
            ' firmware version when one exists.
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, "", "")
            Else
                verret = privDeviceFw & " ->"
            End If

            If verret <> "" Then
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdITR = Stato
                            Exit Function
                        End If
                    Else
                        cmdITR = Stato
                        Exit Function
                    End If
                End If

                TxMessage = ""
                Stato = ""
                TxMessage = CharUsedForComm & "<ITR" & Right("00" & strPos, 2)

                Me.WriteSerial(CallingFormName)
                If Me.ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                    cmdITR = Stato
                    Exit Function
                End If

                temp = RxMessage
                ' On the serial path the header must sit at the very start of the reply.
                If Mid(temp, 1, 6) = "ITR" & Right("00" & strPos, 2) & ":" Then
                    f1 = InStr(temp, ":")
                    f2 = InStr(f1 + 1, temp, vbCrLf)
                    If f2 > 0 Then
                        temp1 = Mid(temp, f1 + 1)
                        temp1 = Mid(temp1, 1, Len(temp1) - 5)
                        temp1 = Trim(temp1)
                        cmdITR = CharUsedForComm & "<ITR" & Right("00" & strPos, 2) & "," & temp1
                    Else
                        cmdITR = ""
                    End If
                Else
                    cmdITR = ""
                End If
                RxMessage = ""

                ' Copied so the result survives the fall-through into the label.
                Stato = cmdITR
            End If
        End If

' Returns "" for every failure, because Stato is only set to a result after a successful read.
ErrorGestitoCmdITR:
        cmdITR = Stato
    End Function

#End Region

#Region "ITRW"

    ''' <summary>
    ''' Serial-only write of an ITR entry (position, phone number, configuration) that always
    ''' queries cmdVER. It returns "ITRWOK" or "ITRWKO", or "" when the firmware is below 115 or an
    ''' error occurs.
    ''' </summary>
    Private Function cmdITRWOLD(ByVal strPos As String, ByVal strPhoneNumber As String, ByVal strConfig As String, Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorGestitoCmdITRWOLD

        Dim Stato As String = ""

        Dim Ack As Boolean

        Dim tmpRet As String
        Dim temp As String
        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer

        Ack = False
        tmpRet = ""
        Stato = ""

        verret = Me.cmdVER(CallingFormName, True, "", "")
        If verret <> "" Then
            f1 = InStr(verret, ".")
            If f1 > 0 Then
                f2 = InStr(f1 + 1, verret, ".")
                If f2 > 0 Then
                    f3 = InStr(f2 + 1, verret, " ->")
                    temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                    temp = Replace(temp, ".", "")
                    If CInt(temp) < 115 Then
                        cmdITRWOLD = Stato
                        Exit Function
                    End If
                Else
                    cmdITRWOLD = Stato
                    Exit Function
                End If
            End If
            TxMessage = ""
            Stato = ""
            ' Each "+" becomes "A" before the number is placed in the frame.
            strPhoneNumber = Replace(strPhoneNumber, "+", "A")
            ' The phone field is always 20 characters: "+391234" becomes "A391234" plus 13 "F"s,
            ' and longer numbers are cut to their first 20 characters.
            Me.TxMessage = CharUsedForComm & ">ITR" & Right("00" & strPos, 2) & Left(strPhoneNumber & ("FFFFFFFFFFFFFFFFFFFF"), 20) & Right("00" & strConfig, 2)
            tmpRet = "*!" & vbCrLf
            Me.WriteSerial(CallingFormName)
            If Me.ReadSerial(False, CallingFormName, TAGSIZE, tmpRet) = False Then
                cmdITRWOLD = Stato
                Exit Function
            End If
            temp = RxMessage
            Ack = False
            ' Success requires the exact "ITR:>*!" CRLF acknowledgement in the reply.
            If InStr(temp, "ITR:>*!" & vbCrLf) > 0 Then
                cmdITRWOLD = "ITRWOK"
            Else
                cmdITRWOLD = "ITRWKO"
            End If
            RxMessage = ""
            ' Without this line the label at the end would return "" even after a completed
            ' exchange.
            Stato = cmdITRWOLD
        End If

ErrorGestitoCmdITRWOLD:
        cmdITRWOLD = Stato
    End Function

    ''' <summary>
    ''' Writes a phone number and configuration to ITR position strPos and returns "ITRWOK" or
    ''' "ITRWKO". Unlike cmdIPAW, firmware below 115 yields "" here rather than an OK.
    ''' </summary>
    Private Function cmdITRW(ByVal strPos As String, ByVal strPhoneNumber As String, ByVal strConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorGestitoCmdITRW

        Dim Stato As String = ""

        Dim Ack As Boolean

        Dim tmpRet As String
        Dim temp As String
        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer

        Ack = False
        tmpRet = ""
        Stato = ""

        ' Both branches encode the phone number the same way; only the framing, the wait and the
        ' acknowledgement check differ.
        If CallingFormName = "TCPIP" Then
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                verret = privDeviceFw & " ->"
            End If
            If verret <> "" Then
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdITRW = Stato
                            Exit Function
                        End If
                    Else
                        cmdITRW = Stato
                        Exit Function
                    End If
                End If
                TxMessage = ""
                Stato = ""
                ' Each "+" becomes "A" before padding, and the field is then padded with "F" to
                ' exactly 20 characters.
                strPhoneNumber = Replace(strPhoneNumber, "+", "A")
                ' Frame layout: "C*SNG", destination, CharUsedForComm, ">ITR", 2-digit position,
                ' 20-character number, 2-digit config, "*!".
                Me.TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">ITR" & Right("00" & strPos, 2) & Left(strPhoneNumber & ("FFFFFFFFFFFFFFFFFFFF"), 20) & Right("00" & strConfig, 2) & "*!"

                tmpRet = "*!" & vbCrLf
                RxON = True
                Me.WriteSerial(CallingFormName)

                Dim RxThread As New Thread(AddressOf ricevi)
                RxThread.Start("*!" & vbCrLf)

                While RxON
                    Application.DoEvents()
                    Thread.Sleep(200)
                End While

                If Me.ReadSerial(False, CallingFormName, TAGSIZE, tmpRet) = False Then
                    cmdITRW = Stato
                    Exit Function
                End If
                temp = RxMessage
                Ack = False
                ' The acknowledgement must carry this destination; the CRLF is not required on
                ' this path.
                If InStr(temp, "C*SNG" & DeviceDestination & "ITR:>*!") > 0 Then
                    cmdITRW = "ITRWOK"
                Else
                    cmdITRW = "ITRWKO"
                End If
                RxMessage = ""

                ' Exit Function keeps the error label from replacing the result with Stato.
                Exit Function
            End If
        Else
            If privDeviceFw = "" Then
                verret = Me.cmdVER(CallingFormName, True, "", "")
            Else
                verret = privDeviceFw & " ->"
            End If
            If verret <> "" Then
                f1 = InStr(verret, ".")
                If f1 > 0 Then
                    f2 = InStr(f1 + 1, verret, ".")
                    If f2 > 0 Then
                        f3 = InStr(f2 + 1, verret, " ->")
                        temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                        temp = Replace(temp, ".", "")
                        If CInt(temp) < 115 Then
                            cmdITRW = Stato
                            Exit Function
                        End If
                    Else
                        cmdITRW = Stato
                        Exit Function
                    End If
                End If
                TxMessage = ""
                Stato = ""
                strPhoneNumber = Replace(strPhoneNumber, "+", "A")
                ' The same payload as the TCPIP frame, without the "C*SNG" prefix and the "*!"
                ' suffix.
                TxMessage = CharUsedForComm & ">ITR" & Right("00" & strPos, 2) & Left(strPhoneNumber & ("FFFFFFFFFFFFFFFFFFFF"), 20) & Right("00" & strConfig, 2)
                tmpRet = "*!" & vbCrLf
                Me.WriteSerial(CallingFormName)
                If Me.ReadSerial(False, CallingFormName, TAGSIZE, tmpRet) = False Then
                    cmdITRW = Stato
                    Exit Function
                End If
                temp = RxMessage
                Ack = False
                ' On the serial path the CRLF must follow "ITR:>*!" for an OK.
                If InStr(temp, "ITR:>*!" & vbCrLf) > 0 Then
                    cmdITRW = "ITRWOK"
                Else
                    cmdITRW = "ITRWKO"
                End If
                RxMessage = ""
                ' Needed because execution falls through into the label that returns Stato.
                Stato = cmdITRW
            End If
        End If

ErrorGestitoCmdITRW:
        cmdITRW = Stato
    End Function

#End Region

#Region "UTR"

    ''' <summary>
    ''' Serial-only read of the UTR value that always queries cmdVER. It returns "UTR," plus the
    ''' trimmed value, or "" when the firmware is below 115, the reply does not match, or an error
    ''' occurs.
    ''' </summary>
    Private Function cmdUTROLD(Optional ByVal CallingFormName As String = "") As String

        On Error GoTo ErrorGestitoCmdUTROLD

        Dim Stato As String = ""

        Dim verret As String

        Dim f1 As Integer
        Dim f2 As Integer
        Dim f3 As Integer
        Dim temp As String

        ' The version gate is the same as in the other methods: a parsed number below 115 returns
        ' "" without sending.
        verret = Me.cmdVER(CallingFormName, True, "", "")
        If verret <> "" Then
            f1 = InStr(verret, ".")
            If f1 > 0 Then
                f2 = InStr(f1 + 1, verret, ".")
                If f2 > 0 Then
                    f3 = InStr(f2 + 1, verret, " ->")
                    temp = Mid(verret, f2 + 1, (f3 - f2 - 1))
                    temp = Replace(temp, ".", "")
                    If CInt(temp) < 115 Then
                        cmdUTROLD = Stato
                        Exit Function
                    End If
                Else
                    cmdUTROLD = Stato
                    Exit Function
                End If
            End If

            TxMessage = ""
            Stato = ""
            ' UTR takes no position or data, so the request is just the prefix and "<UTR".
            TxMessage = CharUsedForComm & "<UTR"

            Me.WriteSerial(CallingFormName)
            If Me.ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                cmdUTROLD = Stato
                Exit Function
            End If
            Dim temp1 As String
            temp = RxMessage
            ' The reply must start with "UTR:" exactly.
            If Mid(temp, 1, 4) = "UTR:" Then
                f1 = InStr(temp, ":")
                f2 = InStr(f1 + 1, temp, vbCrLf)
                If f2 > 0 Then
                    temp1 = Mid(temp, f1 + 1)
                    temp1 = Mid(temp1, 1, Len(temp1) - 5)
                    temp1 = Trim(temp1)
                    ' The value is taken after the colon, with the last five characters dropped
                    ' and the rest trimmed, as in the ITR readers.
                    cmdUTROLD = "UTR," & temp1
                Else
                    cmdUTROLD = ""
                End If
            Else
                cmdUTROLD = ""
            End If
            RxMessage = ""

            ' Copied into Stato because the label at the end assigns Stato as the result.
            Stato = cmdUTROLD
        End If

' Returns "" after an error or an early failure, and the parsed result after a completed read.
ErrorGestitoCmdUTROLD:
        cmdUTROLD = Stato
    End Function

#End Region

End Class
