' Private helpers of the NaNo protocol class that read and write Verticality alert settings,
' phonebook and button audio profiles and the microphone and speaker profile, plus two conversion
' helpers. Each command helper follows the same pattern: it returns early if the shared Busy flag
' is set, then sets Busy and sends through a cmd routine. The TCP/IP channel also receives the
' device destination and source. The helper then checks the reply's tag and clears Busy again,
' both normally and in the exception handler. Getters return the payload, ERROR for an
' unrecognised reply, or an empty string when busy or on exception; setters return True only on
' the command's OK reply. Option Strict Off lets the Integer, Long, Double and String conversions
' used throughout happen implicitly.
Option Strict Off
Option Explicit On

Imports System.Net.Sockets

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "Private definitions"
    'Variabile che indica il tipo di canale di comunicazione (SERIAL, USB o TCPIP)

    ' Variabile che indica se mostrare gli eventuali errori con MsgBox

    'Costante che indica la lunghezza dei messaggi NaNo in termine di byte

    'Variabile che indica che l'oggetto e' occupato.
    'E' una variabile privata e serve per evitare di inviare comandi successivi
    'a NaNo prima che questi siano stati completati

#End Region

#Region "Private functions"

    'Comando avanzato "SET VERTICALITY ALERT SMS PHONE NUMBER ID" (Vers > 1.50 e 4.52 - profilo "Verticality")
    Private Function privSetVerticalityAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer, ByVal intPhoneNoID_2 As Integer, ByVal intPhoneNoID_3 As Integer, ByVal intPhoneNoID_4 As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim strRisposta As String

        Dim strNumeri As String
        strRisposta = ""
        ' The False default also covers the early exits: a busy object or an exception returns
        ' False without a separate assignment.
        privSetVerticalityAlertSMSPhoneNoID = False

        Try
            ' If another command is in progress the method returns at once without sending
            ' anything; Busy is only set after this check passes.
            If Busy = True Then Exit Function
            Busy = True

            ' Each slot is encoded as E when it is 0, otherwise as its decimal text, and the slots
            ' are joined without separators, so IDs 3,0,1,0 give 3E1E.
            If intPhoneNoID_1 = 0 Then strNumeri = "E" Else strNumeri = intPhoneNoID_1

            If intPhoneNoID_2 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_2
            If intPhoneNoID_3 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_3
            If intPhoneNoID_4 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_4

            ' Only the TCP/IP channel carries the destination and source device addresses; serial
            ' and USB calls pass just the channel type.
            If CommType = "TCPIP" Then
                strRisposta = cmdKFW("DS", strNumeri, CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdKFW("DS", strNumeri, CommType)
            End If

            ' Success is judged only by the KFWOK prefix of the reply; any other text leaves the
            ' result False.
            If Mid(strRisposta, 1, 5) = "KFWOK" Then
                privSetVerticalityAlertSMSPhoneNoID = True
            End If

            Busy = False

        Catch ex As Exception
            ' Busy is cleared here too, so an exception from the command layer does not lock out
            ' later calls; the message is shown only when boolShowError is set.
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "GET VERTICALITY ALERT VOICE CALL PHONE NUMBER ID" (Vers > 1.50 e 4.52 - profilo "Verticality")
    Private Function privGetVerticalityAlertVoiceCallPhoneNoID(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strRisposta As String
        Dim ReturnString As String

        strRisposta = ""
        ReturnString = ""
        privGetVerticalityAlertVoiceCallPhoneNoID = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdKF("DV", CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdKF("DV", CommType)
            End If

            ' The reply must start with KF, followed by up to four ID characters at positions 4 to
            ' 7.
            If Mid(strRisposta, 1, 3) = "KF," Then
                ' Each position is kept if numeric, otherwise replaced with 0. Mid past the end of
                ' a short reply yields an empty string, which is replaced the same way, so a reply
                ' KF,31 gives 3,1,0,0.
                If IsNumeric(Mid(strRisposta, 4, 1)) Then
                    ReturnString = Mid(strRisposta, 4, 1) & ","
                Else
                    ReturnString = "0,"
                End If

                If IsNumeric(Mid(strRisposta, 5, 1)) Then
                    ReturnString = ReturnString & Mid(strRisposta, 5, 1) & ","
                Else
                    ReturnString = ReturnString & "0,"
                End If

                If IsNumeric(Mid(strRisposta, 6, 1)) Then
                    ReturnString = ReturnString & Mid(strRisposta, 6, 1) & ","
                Else
                    ReturnString = ReturnString & "0,"
                End If

                If IsNumeric(Mid(strRisposta, 7, 1)) Then
                    ReturnString = ReturnString & Mid(strRisposta, 7, 1)
                Else
                    ReturnString = ReturnString & "0"
                End If

                privGetVerticalityAlertVoiceCallPhoneNoID = ReturnString
            Else
                ' A reply without the KF, tag gives ERROR, while a busy object or an exception
                ' leaves the empty string set at the start, so callers can tell the two cases
                ' apart.
                privGetVerticalityAlertVoiceCallPhoneNoID = "ERROR"
            End If
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try

    End Function

    'Comando avanzato "SET VERTICALITY ALERT VOICE CALL PHONE NUMBER ID" (Vers > 1.50 e 4.52 - profilo "Verticality")
    Private Function privSetVerticalityAlertVoiceCallPhoneNoID(ByVal intPhoneNoID_1 As Integer, ByVal intPhoneNoID_2 As Integer, ByVal intPhoneNoID_3 As Integer, ByVal intPhoneNoID_4 As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim strRisposta As String

        Dim strNumeri As String
        strRisposta = ""
        privSetVerticalityAlertVoiceCallPhoneNoID = False

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Same encoding as the SMS setter but sent under key DV, the key the voice call getter
            ' reads; IDs 0,2,0,0 give E2EE.
            If intPhoneNoID_1 = 0 Then strNumeri = "E" Else strNumeri = intPhoneNoID_1

            If intPhoneNoID_2 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_2
            If intPhoneNoID_3 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_3
            If intPhoneNoID_4 = 0 Then strNumeri = strNumeri & "E" Else strNumeri = strNumeri & intPhoneNoID_4

            If CommType = "TCPIP" Then
                strRisposta = cmdKFW("DV", strNumeri, CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdKFW("DV", strNumeri, CommType)
            End If

            If Mid(strRisposta, 1, 5) = "KFWOK" Then
                privSetVerticalityAlertVoiceCallPhoneNoID = True
            End If

            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Get_Verticality_Pre_Alert_Duration" (Vers > 1.50 e 4.70 - profilo "Verticality")
    Private Function privGetVerticalityPreAlertDuration(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strRisposta As String

        strRisposta = ""
        privGetVerticalityPreAlertDuration = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdPRUM(CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdPRUM(CommType)
            End If

            ' The value is everything from the sixth character on, dropping the four-letter tag
            ' and the character after it, and is returned as text without a numeric check;
            ' PRUM,120 returns 120.
            If Mid(strRisposta, 1, 4) = "PRUM" Then
                privGetVerticalityPreAlertDuration = Mid(strRisposta, 6)
            Else
                privGetVerticalityPreAlertDuration = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Set_Verticality_Pre_Alert_Duration" (Vers > 1.50 e 4.70 - profilo "Verticality")
    Private Function privSetVerticalityPreAlertDuration(ByVal intDuration As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strRisposta As String

        strRisposta = ""
        privSetVerticalityPreAlertDuration = False

        Try
            'Se la busy e' find dal comando Read ti esci
            If Busy Then Exit Function

            ' Se il parametro e' fuori campo esci
            If intDuration < 0 Or intDuration > 1800 Then Exit Function

            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdPRUMW(intDuration, CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdPRUMW(intDuration, CommType)
            End If

            ' Only a reply starting with PRUMWOK counts as success.
            If Mid(strRisposta, 1, 7) = "PRUMWOK" Then privSetVerticalityPreAlertDuration = True
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Get_Verticality_Acoustic_Pre_Alert_Duration" (Vers > 1.50 e 4.67 - profilo "Verticality")
    Private Function privGetVerticalityAcousticPreAlertDuration(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strRisposta As String

        strRisposta = ""
        privGetVerticalityAcousticPreAlertDuration = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdTAUM(CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdTAUM(CommType)
            End If

            ' As with PRUM, the value is returned as raw text from the sixth character on.
            If Mid(strRisposta, 1, 4) = "TAUM" Then
                privGetVerticalityAcousticPreAlertDuration = Mid(strRisposta, 6)
            Else
                privGetVerticalityAcousticPreAlertDuration = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Set_Verticality_Acoustic_Pre_Alert_Duration" (Vers > 1.50 e 4.67 - profilo "Verticality")
    Private Function privSetVerticalityAcousticPreAlertDuration(ByVal intDuration As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strRisposta As String

        strRisposta = ""
        privSetVerticalityAcousticPreAlertDuration = False
        Try
            'Se la busy e' find dal comando Read ti esci
            If Busy Then Exit Function

            'Se il parametro e' fuori campo esci
            If intDuration < 0 Or intDuration > 1800 Then Exit Function
            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdTAUMW(intDuration, CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdTAUMW(intDuration, CommType)
            End If

            If Mid(strRisposta, 1, 7) = "TAUMWOK" Then privSetVerticalityAcousticPreAlertDuration = True
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    ' Trasforma una variabile Byte in una stringa
    Private Function ByteArrayToString(ByVal arr() As Byte) As String
        Dim temp As String = ""
        Dim i As Integer

        ' Each byte becomes one character through Chr: values up to 127 map to ASCII and higher
        ' values go through the current ANSI code page. An empty array never enters the loop and
        ' returns an empty string.
        For i = LBound(arr) To UBound(arr)
            temp &= Chr(arr(i))
        Next i

        ByteArrayToString = temp
    End Function


    'Funzione per l'uso del GPS
    ' Variabile strText deve essere E6loc,E6pos,B2loc,B2pos,F4loc,F4pos
    Private Function CalcolaCoordinateGPS(ByVal strText As String) As String
        Dim strLongitude As String = ""
        Dim strLatitude As String = ""
        Dim Sum As String = ""

        Dim Year As String = ""
        Dim Month As String = ""
        Dim Day As String = ""
        Dim Hour As String = ""
        Dim Minute As String = ""
        Dim TimeStamp As String = ""

        ' A text starting with B or F is treated as carrying no position, so every field stays
        ' empty and the result is ,,; .
        If Mid(strText, 1, 1) = "B" Or Mid(strText, 1, 1) = "F" Then
            strLongitude = ""
            strLatitude = ""
            TimeStamp = ""
        Else
            ' Calcolo la Latitudine
            For i As Integer = 0 To 6 Step 2
                If i = 0 Then
                    ' If the text is too short, Mid returns an empty string and CLng of a bare &H
                    ' throws; there is no Try in this function, so the exception reaches the
                    ' caller.
                    Sum = CLng("&H" & Mid(strText, 1 + i, 2))
                    strLongitude = CLng(Sum) << 20

                ElseIf i = 2 Then
                    Sum = CLng("&H" & Mid(strText, 1 + i, 2))
                    strLongitude = CLng(strLongitude) + (CLng(Sum) << 12)

                ElseIf i = 4 Then
                    Sum = CLng("&H" & Mid(strText, 1 + i, 2))
                    strLongitude = CLng(strLongitude) + (CLng(Sum) << 4)

                ElseIf i = 6 Then
                    Sum = CLng("&H" & Mid(strText, 1 + i, 2))
                    strLongitude = CLng(strLongitude) + (CLng(Sum) >> 4)
                    ' The low nibble of the fourth byte is not part of the first value; shifted by
                    ' 25 it becomes the top four bits of the second value.
                    strLatitude = (CLng(Sum) And &HFS) << 25

                    strLongitude = (CDbl(strLongitude) / 1000000) - 90
                End If
            Next i

            ' Calcolo la Longitudine
            For i As Integer = 0 To 6 Step 2
                If i = 0 Then
                    Sum = CLng("&H" & Mid(strText, 9 + i, 2))
                    strLatitude = CLng(strLatitude) + (CLng(Sum) << 17)
                ElseIf i = 2 Then
                    Sum = CLng("&H" & Mid(strText, 9 + i, 2))
                    strLatitude = CLng(strLatitude) + (CLng(Sum) << 9)
                ElseIf i = 4 Then
                    Sum = CLng("&H" & Mid(strText, 9 + i, 2))
                    strLatitude = CLng(strLatitude) + (CLng(Sum) << 1)
                ElseIf i = 6 Then
                    Sum = CLng("&H" & Mid(strText, 9 + i, 2))
                    strLatitude = CLng(strLatitude) + ((CLng(Sum) >> 7) And 1)

                    strLatitude = (CDbl(strLatitude) / 1000000) - 180
                    ' The low seven bits of byte 8 are the year field, so the timestamp year can
                    ' range from 2000 to 2127.
                    Year = CLng(Sum) And &H7FS
                End If
            Next i

            ' Calcolo la Data
            For i As Integer = 0 To 4 Step 2
                If i = 0 Then
                    Sum = CLng("&H" & Mid(strText, 17 + i, 2))
                    Month = (CLng(Sum) >> 4) And &HFS
                    Day = (CLng(Sum) And &HFS) << 1
                ElseIf i = 2 Then
                    Sum = CLng("&H" & Mid(strText, 17 + i, 2))
                    Day = CLng(Day) + (CLng(Sum) >> 7)
                    Hour = (CLng(Sum) >> 2) And &H1FS
                    Minute = (CLng(Sum) And &H3S) << 4
                ElseIf i = 4 Then
                    Sum = CLng("&H" & Mid(strText, 17 + i, 2))
                    Minute = CLng(Minute) + ((CLng(Sum) >> 4) And &HFS)
                End If
            Next i
        End If

        ' Turning the Double into text follows the current culture, so a comma decimal separator
        ' becomes a point and cannot be confused with the commas that separate the fields.
        strLongitude = Replace(strLongitude, ",", ".")
        strLatitude = Replace(strLatitude, ",", ".")

        ' Any field left empty, as in the B or F case, suppresses the timestamp.
        If IsNumeric(Year) = False Or IsNumeric(Month) = False Or IsNumeric(Day) = False Or IsNumeric(Hour) = False Or IsNumeric(Minute) = False Then
            TimeStamp = ""
        Else
            ' Nota: i valori dell'orario sono memorizzati nell'oggetto a gruppi di due cifre,
            '       cioè: 1,5,33,16 ora diventa 01:05:33 am
            TimeStamp = 2000 + CLng(Year) & "-" & Right("00" & Month, 2) & "-" & Right("00" & Day, 2) & " " & Right("00" & Hour, 2) & ":" & Right("00" & Minute, 2) & ":00"

            ' Verifico se la data è valida:
            '       in caso affermativo il valore viene passato alla funzione e quindi all'oggetto
            If IsDate(TimeStamp) = False Then
                TimeStamp = ""
            End If
        End If

        CalcolaCoordinateGPS = strLongitude & "," & strLatitude & "," & TimeStamp & ";"
    End Function

    'Comando avanzato "Get_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privGetWTPhonebookItemAudioProfileUsed(ByVal intPhonebookID As Integer) As String
        Dim strRisposta As String

        strRisposta = ""
        privGetWTPhonebookItemAudioProfileUsed = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' The phonebook ID is sent as plain decimal text without padding, and this command
            ' gets only the channel type, with no device addresses even on TCP/IP.
            strRisposta = cmdIPA(CStr(intPhonebookID), CommType)

            ' The tag is expected at characters 3 to 5, after two leading characters, and the
            ' two-character profile ID is read from characters 7 and 8.
            If Mid(strRisposta, 3, 3) = "IPA" Then
                privGetWTPhonebookItemAudioProfileUsed = Mid(strRisposta, 7, 2)
            Else
                privGetWTPhonebookItemAudioProfileUsed = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Set_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privSetWTPhonebookItemAudioProfileUsed(ByVal intPhonebookID As Integer, ByVal intAudioProfileID As Integer) As Boolean
        Dim strRisposta As String

        strRisposta = ""
        privSetWTPhonebookItemAudioProfileUsed = False
        Try
            'Se la busy e' find dal comando Read ti esci
            If Busy Then Exit Function
            Busy = True

            strRisposta = cmdIPAW(CStr(intPhonebookID), CStr(intAudioProfileID), CommType)

            ' Success requires the reply to start with IPAWOK.
            If Mid(strRisposta, 1, 6) = "IPAWOK" Then privSetWTPhonebookItemAudioProfileUsed = True
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Get_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privGetButton1AudioProfileUsed() As String
        Dim strRisposta As String

        strRisposta = ""
        privGetButton1AudioProfileUsed = ""
        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Button 1 uses the same phonebook audio-profile query with the fixed item ID 09.
            strRisposta = cmdIPA("09", CommType)

            If Mid(strRisposta, 3, 3) = "IPA" Then
                privGetButton1AudioProfileUsed = Mid(strRisposta, 7, 2)
            Else
                privGetButton1AudioProfileUsed = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Set_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privSetButton1AudioProfileUsed(ByVal intAudioProfileID As Integer) As Boolean
        Dim strRisposta As String

        strRisposta = ""
        privSetButton1AudioProfileUsed = False
        Try
            If Busy Then Exit Function
            Busy = True

            ' Writes the profile of fixed item 09, the same item the button 1 getter reads.
            strRisposta = cmdIPAW("09", CStr(intAudioProfileID), CommType)

            If Mid(strRisposta, 1, 6) = "IPAWOK" Then privSetButton1AudioProfileUsed = True

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Get_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privGetButton2AudioProfileUsed() As String

        Dim strRisposta As String
        strRisposta = ""
        privGetButton2AudioProfileUsed = ""

        Try
            If Busy = True Then Exit Function
            Busy = True

            ' Button 2 is the fixed item 10 in the same query.
            strRisposta = cmdIPA("10", CommType)

            If Mid(strRisposta, 3, 3) = "IPA" Then
                privGetButton2AudioProfileUsed = Mid(strRisposta, 7, 2)
            Else
                privGetButton2AudioProfileUsed = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Set_WT_Phonebook_Item_AudioProfileUsed" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privSetButton2AudioProfileUsed(ByVal intAudioProfileID As Integer) As Boolean
        Dim strRisposta As String
        strRisposta = ""
        privSetButton2AudioProfileUsed = False
        Try
            If Busy Then Exit Function
            Busy = True

            ' Writes item 10, matching the button 2 getter.
            strRisposta = cmdIPAW("10", CStr(intAudioProfileID), CommType)

            If Mid(strRisposta, 1, 6) = "IPAWOK" Then privSetButton2AudioProfileUsed = True

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function

    'Comando avanzato "Get_Microphone_A_Speaker_Profile" (Vers > 2.19 e 4.03 - profilo "Cm")
    Private Function privGetMicroAndSpeakerProfile(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' The query always asks for profile 0; no parameter selects another.
        Dim AudioProfileID As Integer = 0
        Dim strRisposta As String

        strRisposta = ""
        privGetMicroAndSpeakerProfile = ""

        Try
            If Busy Then Exit Function
            Busy = True

            ' Verifico se il comando deve essere inviato via TCP/IP
            If CommType = "TCPIP" Then
                strRisposta = cmdQMS(CStr(AudioProfileID), CommType, DeviceDestination, DeviceSource)
            Else
                strRisposta = cmdQMS(CStr(AudioProfileID), CommType)
            End If

            ' Characters 3 to 5 must be QMS; the microphone value comes from characters 8 and 9
            ' and the speaker value from 10 and 11, so a reply holding 0305 there returns
            ' MIC=03,SPK=05.
            If Mid(strRisposta, 3, 3) = "QMS" Then
                privGetMicroAndSpeakerProfile = "MIC=" & Mid(strRisposta, 8, 2) & ",SPK=" & Mid(strRisposta, 10, 2)
            Else
                privGetMicroAndSpeakerProfile = "ERROR"
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)
        End Try
    End Function
#End Region

End Class
