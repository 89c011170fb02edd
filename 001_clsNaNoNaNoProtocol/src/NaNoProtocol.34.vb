Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol
    '****************************************************************************
    'Declarations
    '****************************************************************************

    Private Function privSetPanicAlertVoiceCallPhoneNoID(ByVal intPhoneNoID_1 As Integer, _
                                                     ByVal intPhoneNoID_2 As Integer, _
                                                     ByVal intPhoneNoID_3 As Integer, _
                                                     ByVal intPhoneNoID_4 As Integer, _
                                                      Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As Boolean
        ' parameters: 1,2,3,4 for contact numbers, 0 for no number. Empty string for none or all
        ' example: PVW1203, only 2 contact numbers
        Dim strBuffer As String
        Dim strAck As String = ""
        privSetPanicAlertVoiceCallPhoneNoID = False

        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' build the IDs string
            If intPhoneNoID_1 = 0 Then
                ' A zero ID is sent as "E". Each other ID is written as its decimal text, so the
                ' string is four characters only when every ID is 0 to 9, e.g. (1,2,0,3) gives
                ' "12E3".
                strBuffer = "E"
            Else
                strBuffer = intPhoneNoID_1
            End If
            If intPhoneNoID_2 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_2
            End If
            If intPhoneNoID_3 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_3
            End If
            If intPhoneNoID_4 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_4
            End If
            ' The destination and source are only passed over TCPIP. On the serial port the
            ' caller's values are ignored and empty strings are sent.
            If CommType = "TCPIP" Then
                strAck = cmdKFW("PV", strBuffer, CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKFW("PV", strBuffer, CommType, "", "")
            End If
            ' Success needs the reply to start with "KFWOK". Any other reply leaves the result
            ' False.
            If Mid(strAck, 1, 5) = "KFWOK" Then
                privSetPanicAlertVoiceCallPhoneNoID = True
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            ' Exceptions are never rethrown. The caller only sees the default result, and the
            ' message is shown only when boolShowError is set.
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    ' implements NoMovementInhibition
    Private Function privGetNoMovementAlertSettings(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' returns no movement alert settings
        ' returns the alert settings as text, comma-separated, where 
        ' s = SMS alert
        ' v = voice call alert
        ' g = GPRS alert
        ' Format: s,v,g

        Dim strAck As String = ""
        Dim strSMS As String = ""
        Dim strGPRS As String = ""
        Dim strVoiceCall As String = ""

        privGetNoMovementAlertSettings = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' get the no movement alert settings
            If CommType = "TCPIP" Then
                strAck = cmdAIU(CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdAIU(CommType, "", "")
            End If
            If Mid(strAck, 1, 3) = "AIU" Then
                ' get no movement alert settings
                ' AIU,00144444000g0svX
                strAIU = Mid(strAck, 5, 8)
                ' Ack positions 6, 7 and 8 hold g, v and s. They are reported in the order s, v,
                ' g.
                If Mid(strAck, 8, 1) = "1" Then
                    strSMS = "SMS NO MOVEMENT ALERT ON"
                Else
                    strSMS = "SMS NO MOVEMENT ALERT OFF"
                End If
                If Mid(strAck, 7, 1) = "1" Then
                    strVoiceCall = "VOICE CALL NO MOVEMENT ALERT ON"
                Else
                    strVoiceCall = "VOICE CALL NO MOVEMENT ALERT OFF"
                End If
                If Mid(strAck, 6, 1) = "1" Then
                    strGPRS = "GPRS NO MOVEMENT ALERT ON"
                Else
                    strGPRS = "GPRS NO MOVEMENT ALERT OFF"
                End If
                privGetNoMovementAlertSettings = strSMS & "," & strVoiceCall & "," & strGPRS
            Else
                ' "ERROR" marks a reply without the AIU prefix. The setters test for this exact
                ' text before writing.
                privGetNoMovementAlertSettings = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetNoMovementAlertSettings(ByVal boolSMSNoMovementAlertON As Boolean, _
                                                   ByVal boolVoiceCallNoMovementAlertON As Boolean, _
                                                   ByVal boolGPRSNoMovementAlertON As Boolean, _
                                                   Optional ByVal DeviceDestination As String = "", _
                                                   Optional ByVal DeviceSource As String = "") As Boolean
        ' parameters: s boolean value, v boolean value, g boolean value
        ' s is the SMS no movement alert (very slow)
        ' v is the voice call no movement alert 
        ' g is the GPRS no movement alert (least power consumption)
        ' note: even when the device is configured with no movement alert ON, 60 seconds of movement
        ' are needed to activate it
        Dim strBuffer As String
        Dim strAck As String = ""
        Dim strAIUData As String
        Dim strSettings As String = ""
        ' The current settings are read first, so that the stored AIU data can be sent back
        ' together with the new no movement alert settings

        privSetNoMovementAlertSettings = False

        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' build AIU hex string
            strBuffer = "0"
            If boolGPRSNoMovementAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If
            If boolVoiceCallNoMovementAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If
            If boolSMSNoMovementAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If

            If CommType = "TCPIP" Then
                ' Write buffer to device
                ' first restore busy flag to false because privGetNoMovementAlertSettings sets it back to True
                ' This is a disgusting but effective way to get the current No Movement Alert settings
                ' before attempting to set the No Movement Alert Settings.
                Busy = False
                strSettings = privGetNoMovementAlertSettings(DeviceDestination, DeviceSource)
                ' The getter sets Busy back to False when it finishes, so it is raised again here
                ' to keep the rest of this write guarded.
                Busy = True
                ' A failed read gives "ERROR", or "" when the read threw. Nothing is written then
                ' and the function returns False. DoEvents only lets pending window messages run.
                If strSettings = "ERROR" Or strSettings = "" Then
                    Application.DoEvents()
                Else
                    ' strAIU holds the 8 characters read after "AIU,". The first four are replaced
                    ' by strBuffer and the last four are kept, e.g. strBuffer "0011" with strAIU
                    ' "01010110" sends "0011" and "0110".
                    strAIUData = Mid(strAIU, 5)
                    strAck = cmdAIUW(strBuffer, strAIUData, CommType, DeviceDestination, DeviceSource)

                    If Mid(strAck, 1, 6) = "AIUWOK" Then
                        privSetNoMovementAlertSettings = True
                    End If
                End If
            Else
                Busy = False
                strSettings = privGetNoMovementAlertSettings("", "")
                Busy = True
                If strSettings = "ERROR" Or strSettings = "" Then
                    Application.DoEvents()
                Else
                    strAIUData = Mid(strAIU, 5)
                    strAck = cmdAIUW(strBuffer, strAIUData, CommType, "", "")

                    If Mid(strAck, 1, 6) = "AIUWOK" Then
                        privSetNoMovementAlertSettings = True
                    End If
                End If
            End If

            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            ' An exception in the write also clears Busy, so the next call is not blocked.
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privGetNoMovementAlertSMSPhoneNoID(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' returns the numbers list "1,2,3,4" or "0", 0 means no number, blank for no numbers
        Dim strAck As String = ""
        Dim strBuffer As String = ""
        privGetNoMovementAlertSMSPhoneNoID = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            If CommType = "TCPIP" Then
                strAck = cmdKF("IS", CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKF("IS", CommType, "", "")
            End If
            If Mid(strAck, 1, 3) = "KF," Then
                ' The four slots follow "KF,". Any slot that is not a digit, including an "E" or a
                ' slot past the end of a short reply, becomes "0", so "KF,12E3" gives "1,2,0,3".
                If IsNumeric(Mid(strAck, 4, 1)) Then
                    strBuffer = Mid(strAck, 4, 1) & ","
                Else
                    strBuffer = "0,"
                End If
                If IsNumeric(Mid(strAck, 5, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 5, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 6, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 6, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 7, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 7, 1)
                Else
                    strBuffer = strBuffer & "0"
                End If
                privGetNoMovementAlertSMSPhoneNoID = strBuffer
            Else
                ' "ERROR" means the device replied with something else. An empty result instead
                ' means the call was skipped while busy or an exception was caught.
                privGetNoMovementAlertSMSPhoneNoID = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetNoMovementAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer, _
                                                 ByVal intPhoneNoID_2 As Integer, _
                                                 ByVal intPhoneNoID_3 As Integer, _
                                                 ByVal intPhoneNoID_4 As Integer, _
                                                  Optional ByVal DeviceDestination As String = "", _
                                                  Optional ByVal DeviceSource As String = "") As Boolean
        ' parameters: 1,2,3,4 for contact numbers, 0 for no number
        Dim strBuffer As String
        Dim strAck As String = ""
        privSetNoMovementAlertSMSPhoneNoID = False
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' build the IDs string
            If intPhoneNoID_1 = 0 Then
                ' A zero ID is sent as "E". Each other ID is written as its decimal text, so the
                ' string is four characters only when every ID is 0 to 9, e.g. (1,0,0,4) gives
                ' "1EE4".
                strBuffer = "E"
            Else
                strBuffer = intPhoneNoID_1
            End If
            If intPhoneNoID_2 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_2
            End If
            If intPhoneNoID_3 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_3
            End If
            If intPhoneNoID_4 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_4
            End If
            If CommType = "TCPIP" Then
                strAck = cmdKFW("IS", strBuffer, CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKFW("IS", strBuffer, CommType, "", "")
            End If
            If Mid(strAck, 1, 5) = "KFWOK" Then
                privSetNoMovementAlertSMSPhoneNoID = True
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privGetNoMovementAlertVoiceCallPhoneNoID(Optional ByVal DeviceDestination As String = "", _
                                                                  Optional ByVal DeviceSource As String = "") As String
        ' returns the numbers list "1,2,3,4" or "0", 0 means no number, blank for no numbers
        Dim strAck As String = ""
        Dim strBuffer As String = ""
        privGetNoMovementAlertVoiceCallPhoneNoID = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            If CommType = "TCPIP" Then
                strAck = cmdKF("IV", CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKF("IV", CommType, "", "")
            End If
            If Mid(strAck, 1, 3) = "KF," Then
                ' The four slots follow "KF,". Any slot that is not a digit, including an "E" or a
                ' slot past the end of a short reply, becomes "0", so "KF,1EEE" gives "1,0,0,0".
                If IsNumeric(Mid(strAck, 4, 1)) Then
                    strBuffer = Mid(strAck, 4, 1) & ","
                Else
                    strBuffer = "0,"
                End If
                If IsNumeric(Mid(strAck, 5, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 5, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 6, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 6, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 7, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 7, 1)
                Else
                    strBuffer = strBuffer & "0"
                End If
                privGetNoMovementAlertVoiceCallPhoneNoID = strBuffer
            Else
                privGetNoMovementAlertVoiceCallPhoneNoID = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetNoMovementAlertVoiceCallPhoneNoID(ByVal intPhoneNoID_1 As Integer, _
                                               ByVal intPhoneNoID_2 As Integer, _
                                               ByVal intPhoneNoID_3 As Integer, _
                                               ByVal intPhoneNoID_4 As Integer, _
                                                Optional ByVal DeviceDestination As String = "", _
                                                Optional ByVal DeviceSource As String = "") As Boolean
        ' parameters: 1,2,3,4 for contact numbers, 0 for no number
        Dim strBuffer As String
        Dim strAck As String = ""
        privSetNoMovementAlertVoiceCallPhoneNoID = False
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' build the IDs string
            If intPhoneNoID_1 = 0 Then
                ' A zero ID is sent as "E". Each other ID is written as its decimal text, so the
                ' string is four characters only when every ID is 0 to 9, e.g. (2,0,0,0) gives
                ' "2EEE".
                strBuffer = "E"
            Else
                strBuffer = intPhoneNoID_1
            End If
            If intPhoneNoID_2 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_2
            End If
            If intPhoneNoID_3 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_3
            End If
            If intPhoneNoID_4 = 0 Then
                strBuffer = strBuffer & "E"
            Else
                strBuffer = strBuffer & intPhoneNoID_4
            End If
            If CommType = "TCPIP" Then
                strAck = cmdKFW("IV", strBuffer, CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKFW("IV", strBuffer, CommType, "", "")
            End If
            If Mid(strAck, 1, 5) = "KFWOK" Then
                privSetNoMovementAlertVoiceCallPhoneNoID = True
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    ' implements NoMovementPreAlertDuration
    Private Function privGetNoMovementPreAlertDuration(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' get time in seconds from the moment of last device movement before no movement pre alert
        ' is issued
        Dim strAck As String = ""
        privGetNoMovementPreAlertDuration = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' get the no movement pre alert duration
            If CommType = "TCPIP" Then
                strAck = cmdPRIM(CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdPRIM(CommType, "", "")
            End If
            If Mid(strAck, 1, 4) = "PRIM" Then
                ' Everything after "PRIM" and the separator at position 5 is returned as text. It
                ' is not checked to be a number.
                privGetNoMovementPreAlertDuration = Mid(strAck, 6)
            Else
                privGetNoMovementPreAlertDuration = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetNoMovementPreAlertDuration(ByVal intDuration As Integer, _
                                                      Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As Boolean
        ' sets the no movement pre alert duration in seconds
        ' Minimum value: 0, Maximum value: 1200
        Dim strAck As String = ""
        privSetNoMovementPreAlertDuration = False
        Try
            ' Unlike the getters, Busy is only raised after the range check below.
            If Busy Then
                Exit Function
            End If
            ' The range is checked before Busy is raised, so a rejected value returns False and
            ' leaves the flag as it was.
            If (intDuration < 0 Or intDuration > 1200) Then
                Exit Function
            Else
                Busy = True
            End If
            ' set the no movement pre alert duration
            If CommType = "TCPIP" Then
                strAck = cmdPRIMW(intDuration, CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdPRIMW(intDuration, CommType, "", "")
            End If
            If Mid(strAck, 1, 7) = "PRIMWOK" Then
                privSetNoMovementPreAlertDuration = True
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    'Acoustic Inhibition settings 
    ' implements NoMovementAcousticPreAlertDuration
    Private Function privGetNoMovementAcousticPreAlertDuration(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' get time in seconds from the moment of last device movement before no movement acoustic
        ' pre alert is issued
        Dim strAck As String = ""
        privGetNoMovementAcousticPreAlertDuration = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' get the no movement acoustic pre alert duration
            If CommType = "TCPIP" Then
                strAck = cmdTAIM(CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdTAIM(CommType, "", "")
            End If
            If Mid(strAck, 1, 4) = "TAIM" Then
                ' Everything after "TAIM" and the separator at position 5 is returned as text. It
                ' is not checked to be a number.
                privGetNoMovementAcousticPreAlertDuration = Mid(strAck, 6)
            Else
                privGetNoMovementAcousticPreAlertDuration = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetNoMovementAcousticPreAlertDuration(ByVal intDuration As Integer, _
                                                      Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As Boolean
        ' sets the no movement acoustic pre alert duration in seconds
        ' Minimum value: 0, Maximum value: 1200
        Dim strAck As String = ""
        privSetNoMovementAcousticPreAlertDuration = False
        Try
            If Busy Then
                Exit Function
            End If
            ' The range is checked before Busy is raised, so a rejected value returns False and
            ' leaves the flag as it was.
            If (intDuration < 0 Or intDuration > 1200) Then
                Exit Function
            Else
                Busy = True
            End If
            ' set the no movement acoustic pre alert duration
            If CommType = "TCPIP" Then
                strAck = cmdTAIMW(intDuration, CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdTAIMW(intDuration, CommType, "", "")
            End If
            If Mid(strAck, 1, 7) = "TAIMWOK" Then
                privSetNoMovementAcousticPreAlertDuration = True
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    '---------------------------------------------------------------------
    Private Function privGetVerticalityAlertSettings(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' returns verticality alert settings
        ' returns the alert settings as text, comma-separated, where 
        ' s = SMS alert
        ' v = voice call alert
        ' g = GPRS alert
        ' Format: s,v,g

        Dim strAck As String = ""
        Dim strSMS As String = ""
        Dim strGPRS As String = ""
        Dim strVoiceCall As String = ""

        privGetVerticalityAlertSettings = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' get the alert settings
            If CommType = "TCPIP" Then
                strAck = cmdAIU(CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdAIU(CommType, "", "")
            End If
            If Mid(strAck, 1, 3) = "AIU" Then
                ' get verticality alert settings
                strAIU = Mid(strAck, 5, 8)
                ' Ack positions 10, 11 and 12 hold g, v and s. They are reported in the order s,
                ' v, g.
                If Mid(strAck, 12, 1) = "1" Then
                    strSMS = "SMS VERTICALITY ALERT ON"
                Else
                    strSMS = "SMS VERTICALITY ALERT OFF"
                End If
                If Mid(strAck, 11, 1) = "1" Then
                    strVoiceCall = "VOICE CALL VERTICALITY ALERT ON"
                Else
                    strVoiceCall = "VOICE CALL VERTICALITY ALERT OFF"
                End If
                If Mid(strAck, 10, 1) = "1" Then
                    strGPRS = "GPRS VERTICALITY ALERT ON"
                Else
                    strGPRS = "GPRS VERTICALITY ALERT OFF"
                End If
                privGetVerticalityAlertSettings = strSMS & "," & strVoiceCall & "," & strGPRS
            Else
                ' "ERROR" marks a reply without the AIU prefix. The setters test for this exact
                ' text before writing.
                privGetVerticalityAlertSettings = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privSetVerticalityAlertSettings(ByVal boolSMSVerticalityAlertON As Boolean, _
                                                   ByVal boolVoiceCallVerticalityAlertON As Boolean, _
                                                   ByVal boolGPRSVerticalityAlertON As Boolean, _
                                                   Optional ByVal DeviceDestination As String = "", _
                                                   Optional ByVal DeviceSource As String = "") As Boolean
        ' parameters: s boolean value, v boolean value, g boolean value
        ' s is the SMS verticality alert
        ' v is the voice call verticality alert 
        ' g is the GPRS verticality alert
        Dim strBuffer As String
        Dim strAck As String = ""
        Dim strAIUData As String
        Dim strSettings As String = ""
        ' The current settings are read first, so that the stored AIU data can be sent back
        ' together with the new verticality alert settings

        privSetVerticalityAlertSettings = False

        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            ' build AIU settings part
            strBuffer = ""
            If boolGPRSVerticalityAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If
            If boolVoiceCallVerticalityAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If
            If boolSMSVerticalityAlertON Then
                strBuffer = strBuffer & "1"
            Else
                strBuffer = strBuffer & "0"
            End If

            If CommType = "TCPIP" Then
                ' Write buffer to device
                ' first restore busy flag to false because privGetVerticalityAlertSettings sets it back to True
                Busy = False
                strSettings = privGetVerticalityAlertSettings(DeviceDestination, DeviceSource)
                ' The getter sets Busy back to False when it finishes, so it is raised again here
                ' to keep the rest of this write guarded.
                Busy = True
                ' A failed read gives "ERROR", or "" when the read threw. Nothing is written then
                ' and the function returns False. DoEvents only lets pending window messages run.
                If strSettings = "ERROR" Or strSettings = "" Then
                    Application.DoEvents()
                Else
                    ' The first five characters of strAIU are kept and followed by the three
                    ' verticality flags, so the write still covers all 8 characters, e.g. "00110"
                    ' and "101" give "00110101".
                    strAIUData = Mid(strAIU, 1, 5)
                    strAck = cmdAIUW(strAIUData, strBuffer, CommType, DeviceDestination, DeviceSource)

                    If Mid(strAck, 1, 6) = "AIUWOK" Then
                        privSetVerticalityAlertSettings = True
                    End If
                End If
            Else
                Busy = False
                strSettings = privGetVerticalityAlertSettings("", "")
                Busy = True
                If strSettings = "ERROR" Or strSettings = "" Then
                    Application.DoEvents()
                Else
                    strAIUData = Mid(strAIU, 1, 5)
                    strAck = cmdAIUW(strAIUData, strBuffer, CommType, "", "")

                    If Mid(strAck, 1, 6) = "AIUWOK" Then
                        privSetVerticalityAlertSettings = True
                    End If
                End If
            End If

            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
    Private Function privGetVerticalityAlertSMSPhoneNoID(Optional ByVal DeviceDestination As String = "", _
                                                      Optional ByVal DeviceSource As String = "") As String
        ' returns the numbers list "1,2,3,4" or "0", 0 means no number, blank for no numbers
        Dim strAck As String = ""
        Dim strBuffer As String = ""
        privGetVerticalityAlertSMSPhoneNoID = ""
        Try
            If Busy Then
                Exit Function
            Else
                Busy = True
            End If
            If CommType = "TCPIP" Then
                strAck = cmdKF("DS", CommType, DeviceDestination, DeviceSource)
            Else
                strAck = cmdKF("DS", CommType, "", "")
            End If
            If Mid(strAck, 1, 3) = "KF," Then
                ' The four slots follow "KF,". Any slot that is not a digit, including an "E" or a
                ' slot past the end of a short reply, becomes "0", so "KF,EEEE" gives "0,0,0,0".
                If IsNumeric(Mid(strAck, 4, 1)) Then
                    strBuffer = Mid(strAck, 4, 1) & ","
                Else
                    strBuffer = "0,"
                End If
                If IsNumeric(Mid(strAck, 5, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 5, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 6, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 6, 1) & ","
                Else
                    strBuffer = strBuffer & "0,"
                End If
                If IsNumeric(Mid(strAck, 7, 1)) Then
                    strBuffer = strBuffer & Mid(strAck, 7, 1)
                Else
                    strBuffer = strBuffer & "0"
                End If
                privGetVerticalityAlertSMSPhoneNoID = strBuffer
            Else
                privGetVerticalityAlertSMSPhoneNoID = "ERROR"
            End If
            ' restore protocol busy state to false
            Busy = False
        Catch ex As Exception
            ' restore protocol busy state to false
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            Else
            End If
        End Try
    End Function
End Class
