' Private command methods of the device protocol class, each talking to the device over either a
' TCP/IP link or a non-TCP link chosen by CommType. Every method that takes the shared Busy flag
' returns its default value at once if Busy is already set; otherwise it sets Busy, runs one or
' more cmd exchanges, checks the reply prefix, and clears Busy again on normal exit, early exit
' and exception alike, showing a message box only when boolShowError is set. On TCPIP the
' destination and source addresses are passed through, while the other link always gets empty
' strings. On the non-TCP link, the SMS readings getter and setter first read the firmware version
' and compare it with CnstIntFwNewVersion before touching the device. The raw send methods share
' TxMessage, RxMessage and RxON with WriteSerial, ReadSerial and a background receiver thread.
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "DECLARATIONS"

#End Region

#Region "Commands"

    ''' <summary>
    ''' Returns True only when the reboot reply begins with "REBOOTOK"; any other reply, a busy link
    ''' or an exception gives False.
    ''' </summary>
    Private Function privReboot(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strRiceviReboot As String = ""
        privReboot = False

        Try
            ' Busy is a non-reentrant guard: a call that finds it set leaves it untouched, because
            ' the call already running owns it and will clear it.
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                strRiceviReboot = cmdREBOOT(CommType, DeviceDestination, DeviceSource)
            Else
                strRiceviReboot = cmdREBOOT(CommType, "", "")
            End If

            ' Mid returns whatever characters exist, so a reply shorter than eight characters
            ' simply fails the comparison instead of throwing.
            If Mid(strRiceviReboot, 1, 8) = "REBOOTOK" Then
                privReboot = True
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends arbitrary command text and returns the reply body with its framing removed; the result
    ''' is empty when Busy is set, when ReadSerial fails, when the expected marker is missing, or on
    ''' an exception.
    ''' </summary>
    Private Function privSendCommand(ByVal strCommand As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strCris As String = ""
        Dim strEndingCris As String = ""
        Dim strAppRiceviCRIS As String = ""
        privSendCommand = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                TxMessage = ""
                privSendCommand = ""
                ' TCP framing wraps the command with the prefix, the destination and the
                ' terminator, e.g. destination "01" and command "VER" give "C*SNG01VER*!".
                TxMessage = "C*SNG" + DeviceDestination + strCommand + "*!"
                strEndingCris = "*!" & vbCrLf
                ' RxON is raised before writing and before the receiver thread starts, so the
                ' polling loop below cannot see a stale False and must wait for RxON to be cleared
                ' elsewhere. It pumps UI messages every 200 ms; if RxON is never cleared, the loop
                ' never ends.
                RxON = True
                Call WriteSerial(CommType)
                Dim thKeepToolVisible As New Thread(AddressOf ricevi)
                thKeepToolVisible.Start("*!" & vbCrLf)
                While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(200)
                End While
                ' A failed read leaves the result empty, and Busy must be cleared here because
                ' Exit Function skips the normal clearing at the end.
                If ReadSerial(False, CommType, 0, strEndingCris) = False Then
                    Busy = False
                    Exit Function
                End If
                strAppRiceviCRIS = RxMessage

                ' Replace strips every occurrence of the prefix. Mid then drops the first
                ' remaining character and the last two, e.g. "#ANS*!" becomes "ANS". A remainder
                ' shorter than three characters makes the length negative, so Mid throws and the
                ' catch returns an empty string.
                If InStr(strAppRiceviCRIS, "C*SNG" + DeviceDestination) > 0 Then
                    RxMessage = ""
                    privSendCommand = Replace(strAppRiceviCRIS, "C*SNG" + DeviceDestination, "")
                    privSendCommand = Mid(privSendCommand, 2, Len(privSendCommand) - 3)
                Else
                    RxMessage = ""
                    privSendCommand = ""
                End If
            Else
                TxMessage = ""
                privSendCommand = ""
                TxMessage = strCommand
                ' The non-TCP link has no address framing; the raw command is sent, and the read
                ' waits for the "=*!" terminator.
                strEndingCris = "=*!"
                Call WriteSerial(CommType)
                If ReadSerial(False, CommType, 0, strEndingCris) = False Then
                    Busy = False
                    Exit Function
                End If

                strAppRiceviCRIS = RxMessage
                ' The marker may occur anywhere in the reply, but the last two characters are
                ' always cut, e.g. "ABC*!" gives "ABC".
                If InStr(strAppRiceviCRIS, "*!") > 0 Then
                    RxMessage = ""
                    privSendCommand = strAppRiceviCRIS
                    privSendCommand = Mid(privSendCommand, 1, Len(privSendCommand) - 2)
                Else
                    RxMessage = ""
                    privSendCommand = ""
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns "usm,first,second", built from the USM reply body and two KF slots. The result is
    ''' "ERROR" for a bad reply or an unparsable version, "NOT AVAILABLE" when the non-TCP firmware
    ''' is older than CnstIntFwNewVersion, and empty when Busy is set or an exception occurs.
    ''' </summary>
    Private Function privGetSMSReadingsSettings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strRiceviUSM As String = ""
        Dim strResultUSM As String = ""
        Dim strResultKF As String
        Dim strSuccKF As String = ""
        privGetSMSReadingsSettings = ""
        Dim strFW As String
        Dim FL As Integer
        Dim FL2 As Integer
        Dim FL3 As Integer
        Dim strFWToShow As String
        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                strRiceviUSM = cmdUSM(CommType, DeviceDestination, DeviceSource)
                If Mid(strRiceviUSM, 1, 4) = "USM," Then
                    strResultUSM = Mid(strRiceviUSM, 5)

                    strRiceviUSM = cmdKF("RS", CommType, DeviceDestination, DeviceSource)
                    If Mid(strRiceviUSM, 1, 3) = "KF," Then
                        ' Characters 4 and 5 of the KF reply are two single-character slots, and
                        ' "E" is reported as "0", e.g. "USM,0001" with "KF,3E" yields "0001,3,0".
                        strResultKF = Mid(strRiceviUSM, 4, 1)
                        If strResultKF = "E" Then strResultKF = "0"
                        strSuccKF = Mid(strRiceviUSM, 5, 1)
                        If strSuccKF = "E" Then strSuccKF = "0"
                        privGetSMSReadingsSettings = strResultUSM + "," + strResultKF + "," + strSuccKF
                    Else
                        privGetSMSReadingsSettings = "ERROR"
                    End If
                Else
                    privGetSMSReadingsSettings = "ERROR"
                End If
            Else
                strFWToShow = ""
                strFW = 0
                ' A cached privDeviceFw gets " ->" appended so that it parses exactly like cmdVER
                ' output.
                If privDeviceFw = "" Then
                    strFWToShow = cmdVER(CommType, True, "", "")
                Else
                    strFWToShow = privDeviceFw + " ->"
                End If
                If strFWToShow <> "" Then
                    ' The version number is the text between the second dot and " ->", with dots
                    ' removed, e.g. "1.2.34 ->" gives FL=2, FL2=4, FL3=7 and Mid(s,5,2)="34". If
                    ' there is no dot at all, the text reaches CInt unchanged, and a non-numeric
                    ' value throws into the catch. If " ->" is missing, FL3 is 0, the length goes
                    ' negative and Mid throws.
                    FL = InStr(strFWToShow, ".")
                    If FL > 0 Then
                        FL2 = InStr(FL + 1, strFWToShow, ".")
                        If FL2 > 0 Then
                            FL3 = InStr(FL2 + 1, strFWToShow, " ->")
                            strFWToShow = Mid(strFWToShow, FL2 + 1, FL3 - FL2 - 1)
                            strFWToShow = Replace(strFWToShow, ".", "")
                        Else
                            privGetSMSReadingsSettings = "ERROR"
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    privGetSMSReadingsSettings = "ERROR"
                    Busy = False
                    Exit Function
                End If

                ' Only firmware at or above CnstIntFwNewVersion is queried; older devices get "NOT
                ' AVAILABLE" without any USM or KF exchange.
                If CInt(strFWToShow) >= CnstIntFwNewVersion Then
                    strRiceviUSM = cmdUSM(CommType, "", "")
                    If Mid(strRiceviUSM, 1, 4) = "USM," Then
                        strResultUSM = Mid(strRiceviUSM, 5)

                        strRiceviUSM = cmdKF("RS", CommType, "", "")
                        If Mid(strRiceviUSM, 1, 3) = "KF," Then
                            strResultKF = Mid(strRiceviUSM, 4, 1)
                            If strResultKF = "E" Then strResultKF = "0"
                            strSuccKF = Mid(strRiceviUSM, 5, 1)
                            If strSuccKF = "E" Then strSuccKF = "0"
                            privGetSMSReadingsSettings = strResultUSM + "," + strResultKF + "," + strSuccKF
                        Else
                            privGetSMSReadingsSettings = "ERROR"
                        End If
                    Else
                        privGetSMSReadingsSettings = "ERROR"
                    End If
                Else
                    privGetSMSReadingsSettings = "NOT AVAILABLE"
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes two phone-number slots with KFW and then the enable flag with USMW, returning True
    ''' only when both replies are acknowledged. If KFW fails, USMW is never sent.
    ''' </summary>
    Private Function privSetSMSReadingsSettings(ByVal boolEnabled As Boolean, ByVal intPhoneNoID1 As Integer, ByVal intPhoneNoID2 As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strRiceviKFW As String = ""
        Dim strKFWValue As String
        Dim strUSMWValue As String = ""
        privSetSMSReadingsSettings = False

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' An ID of 0 becomes "E" and two "E" fillers are appended, e.g. IDs 3 and 0 give
            ' "3EEE". An ID with more digits takes more characters.
            If intPhoneNoID1 = 0 Then
                strKFWValue = "E"
            Else
                strKFWValue = CStr(intPhoneNoID1)
            End If
            If intPhoneNoID2 = 0 Then
                strKFWValue = strKFWValue + "E"
            Else
                strKFWValue = strKFWValue + CStr(intPhoneNoID2)
            End If
            strKFWValue = strKFWValue + "EE"

            ' The flag is sent as a four-character field: "0001" enables and "0000" disables.
            If boolEnabled = True Then
                strUSMWValue = "0001"
            Else
                strUSMWValue = "0000"
            End If

            If CommType = "TCPIP" Then
                strRiceviKFW = cmdKFW("RS", strKFWValue, CommType, DeviceDestination, DeviceSource)
                If Mid(strRiceviKFW, 1, 5) = "KFWOK" Then
                    strRiceviKFW = cmdUSMW(strUSMWValue, CommType, DeviceDestination, DeviceSource)
                    If Mid(strRiceviKFW, 1, 6) = "USMWOK" Then
                        privSetSMSReadingsSettings = True
                    End If
                End If
            Else
                Dim strFW As String
                Dim FL As Integer
                Dim FL2 As Integer
                Dim FL3 As Integer
                Dim strFWToShow As String = ""
                strFW = 0
                ' Same version parse and gate as the getter. Here an unparsable or older firmware
                ' simply leaves the result False with nothing written.
                If privDeviceFw = "" Then
                    strFWToShow = cmdVER(CommType, True, "", "")
                Else
                    strFWToShow = privDeviceFw + " ->"
                End If
                If strFWToShow <> "" Then
                    FL = InStr(strFWToShow, ".")
                    If FL > 0 Then
                        FL2 = InStr(FL + 1, strFWToShow, ".")
                        If FL2 > 0 Then
                            FL3 = InStr(FL2 + 1, strFWToShow, " ->")
                            strFWToShow = Mid(strFWToShow, FL2 + 1, FL3 - FL2 - 1)
                            strFWToShow = Replace(strFWToShow, ".", "")
                        Else
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    Busy = False
                    Exit Function
                End If

                If CInt(strFWToShow) >= CnstIntFwNewVersion Then
                    strRiceviKFW = cmdKFW("RS", strKFWValue, CommType, "", "")
                    If Mid(strRiceviKFW, 1, 5) = "KFWOK" Then
                        strRiceviKFW = cmdUSMW(strUSMWValue, CommType, "", "")
                        If Mid(strRiceviKFW, 1, 6) = "USMWOK" Then
                            privSetSMSReadingsSettings = True
                        End If
                    End If
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Supported only on TCPIP, where the MID reply maps to "OK", "NO", "KO" or "NO ANSWER". The
    ''' other link returns "N/A" at once, without checking or setting Busy, because the guard sits
    ''' inside the TCP branch.
    ''' </summary>
    Private Function privSetDisplayMessage(ByVal strMessage As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim StrRiceviMID As String = ""
        privSetDisplayMessage = ""

        If CommType = "TCPIP" Then
            Try
                If Busy = True Then Exit Function
                Busy = True

                StrRiceviMID = cmdMID(strMessage, CommType, DeviceDestination, DeviceSource)
                If Mid(StrRiceviMID, 1, 6) = "MID,OK" Then
                    privSetDisplayMessage = "OK"
                ElseIf Mid(StrRiceviMID, 1, 6) = "MID,NO" Then
                    privSetDisplayMessage = "NO"
                ElseIf Mid(StrRiceviMID, 1, 6) = "MID,KO" Then
                    privSetDisplayMessage = "KO"
                Else
                    privSetDisplayMessage = "NO ANSWER"
                End If

                Busy = False
            Catch ex As Exception
                Busy = False
                If boolShowError Then MsgBox(ex.Message)
            End Try
        Else
            privSetDisplayMessage = "N/A"
        End If
    End Function

    ''' <summary>
    ''' Reports "ON" only when the twelfth character of the EXT reply is "1". Any other character,
    ''' or a reply too short to have one, reports "OFF"; a reply without the "EXT," prefix reports
    ''' "ERROR".
    ''' </summary>
    Private Function privGetSIMPhoneBookOnDisplay(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strRiceviEXT As String = ""
        Dim strSIMPhoneBookSettings As String = ""
        privGetSIMPhoneBookOnDisplay = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                strRiceviEXT = cmdEXT(CommType, DeviceDestination, DeviceSource)
            Else
                strRiceviEXT = cmdEXT(CommType, "", "")
            End If
            If Mid(strRiceviEXT, 1, 4) = "EXT," Then
                strSIMPhoneBookSettings = Mid(strRiceviEXT, 12, 1)
                If strSIMPhoneBookSettings = "1" Then
                    privGetSIMPhoneBookOnDisplay = "ON"
                Else
                    privGetSIMPhoneBookOnDisplay = "OFF"
                End If
            Else
                privGetSIMPhoneBookOnDisplay = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Read-modify-write: the current EXT settings are read first so that the seven characters
    ''' after "EXT," (positions 5 to 11) are written back unchanged, with only the twelfth, the
    ''' phone book flag, replaced. A failed read writes nothing and returns False.
    ''' </summary>
    Private Function privSetSIMPhoneBookOnDisplay(ByVal boolSIMPhoneBookEnabled As Boolean, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strRiceviEXT As String = ""
        Dim strRiceviEXTW As String = ""
        privSetSIMPhoneBookOnDisplay = False

        Try
            If Busy = True Then Exit Function
            Busy = True

            Dim strEXT As String = ""
            If CommType = "TCPIP" Then
                strRiceviEXT = cmdEXT(CommType, DeviceDestination, DeviceSource)
            Else
                strRiceviEXT = cmdEXT(CommType, "", "")
            End If
            If Mid(strRiceviEXT, 1, 4) = "EXT," Then
                ' Mid(…,5,7) keeps the other settings, so the EXTW value is always those
                ' characters plus one flag digit, e.g. "abcdefg" + "1".
                strEXT = Mid(strRiceviEXT, 5, 7)

                If boolSIMPhoneBookEnabled = True Then
                    strRiceviEXTW = strEXT + "1"
                Else
                    strRiceviEXTW = strEXT + "0"
                End If

                If CommType = "TCPIP" Then
                    strRiceviEXT = cmdEXTW(strRiceviEXTW, CommType, DeviceDestination, DeviceSource)
                Else
                    strRiceviEXT = cmdEXTW(strRiceviEXTW, CommType, "", "")
                End If
                If Mid(strRiceviEXT, 1, 6) = "EXTWOK" Then
                    privSetSIMPhoneBookOnDisplay = True
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the single character at position 5 of the MMS reply, or "ERROR" when the "MMS,"
    ''' prefix is missing.
    ''' </summary>
    Private Function privGetShockSensibility(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim StrRiceviMMS As String = ""
        privGetShockSensibility = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                StrRiceviMMS = cmdMMS(CommType, DeviceDestination, DeviceSource)
            Else
                StrRiceviMMS = cmdMMS(CommType, "", "")
            End If
            If Mid(StrRiceviMMS, 1, 4) = "MMS," Then
                privGetShockSensibility = Mid(StrRiceviMMS, 5, 1)
            Else
                privGetShockSensibility = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    Private Function privSetShockSensibility(ByVal strValue As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim StrRiceviMMS As String = ""
        Dim strRiceviMMSW As String = ""
        Dim strRiceviMMSOK As String = ""
        Dim strRiceviTMAX As String = ""
        privSetShockSensibility = False

        Try
            If Busy = True Then Exit Function

            ' Only "0" to "3" are accepted. The check comes before Busy is set, so a rejected
            ' value returns False without touching the guard.
            If Not strValue = "0" And Not strValue = "1" And Not strValue = "2" And Not strValue = "3" Then Exit Function

            Busy = True

            If CommType = "TCPIP" Then
                StrRiceviMMS = cmdMMSW(strValue, CommType, DeviceDestination, DeviceSource)
            Else
                StrRiceviMMS = cmdMMSW(strValue, CommType, "", "")
            End If
            If Mid(StrRiceviMMS, 1, 6) = "MMSWOK" Then
                privSetShockSensibility = True
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends strIN raw on TCPIP and waits for the configuration receiver, which is started with its
    ''' own terminator. A reply starting with "N" gives an empty strOUT, an empty reply gives
    ''' "TIMEOUT", and both return False. Otherwise the first character and the last four are cut,
    ''' e.g. "#DATA*!" plus CrLf (9 characters) gives Mid(s,2,4)="DATA", and the call returns True.
    ''' </summary>
    Private Function privServiceCommand(ByVal strIN As String, ByRef strOUT As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim StrRiceviMMS As String = ""
        privServiceCommand = False

        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                TxMessage = strIN
                RxON = True
                WriteSerial("TCPIP")
                Dim thKeepToolVisible As New Thread(AddressOf riceviConfiguratore2)
                thKeepToolVisible.Start("1N;x*!" & vbCrLf)
                While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(200)
                End While

                If Mid(RxMessage, 1, 1) = "N" Then
                    strOUT = ""
                Else
                    If RxMessage = "" Then
                        strOUT = "TIMEOUT"
                    Else
                        strOUT = Mid(RxMessage, 2, Len(RxMessage) - 5)
                        privServiceCommand = True
                    End If
                End If
            Else
                ' On the non-TCP link nothing is sent: strOUT keeps its incoming value and the
                ' result stays False.
                System.Windows.Forms.Application.DoEvents()
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to fromEpromToFile and returns True once that call returns, without taking the
    ''' Busy guard; an exception from it propagates to the caller.
    ''' </summary>
    Private Function privReadWTConfig(ByVal strConfigDestinationFileNameWithPath As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        fromEpromToFile(strConfigDestinationFileNameWithPath, DeviceDestination, DeviceSource)

        privReadWTConfig = True
    End Function

#End Region

End Class
