' Reads and writes a device's daylight-saving rule, its nine-slot phone book and its SIM number
' over a TCPIP or serial link, chosen by the shared CommType value. Each method turns its
' arguments into device codes, sends a command, and judges success by a marker or prefix in the
' reply. Most commands go through cmd* helpers. Some TCPIP phone-book calls instead fill
' TxMessage, call WriteSerial, start a ricevi thread and poll RxON until it falls, then read
' RxMessage. The shared Busy flag lets only one exchange run at a time: every method except
' privSetWTPhoneBookTCP returns at once while it is set, and clears it on both success and
' exception paths.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.IO.Ports


Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    'VARIABLE USED AS CACHE FOR GLOBAL VARIABLE

    'VARIABLE USED FOR SYNCRONIZE IN TCPIP
    '============================Private Function
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'NAME:set DST settings
    'INPUT:boolDSTEnabled =  dst in use or not (Enabled or Disabled)
    '      stringa   strDSTDeltaT = time to add in DST period (ie. 00.30, 01.00, 02.00,..)
    '      stringa   strStartWeekday =  weekday of starting legale period (MO, TU,...)
    '      stringa   strStartHH =  hh:mm of starting legale period
    '      stringa   strStartMM =  mm of starting legale period
    '      stringa   strStartWeekNo =  week of starting legale period (02, 03, 04, LAST WEEK)
    '      stringa   strEndWeekday =  weekday of ending legale period (MO, TU,...)
    '      stringa   strEndHH =  hh:mm of ending legale period
    '      stringa   strEndMM =  mm of ending legale period
    '      stringa   strEndWeekNo =  week of ending legale period (02, 03, 04, LAST WEEK)
    'OUTPUT: true if ok else false
    '################################################
    Private Function privSetDSTSettings(ByVal boolDSTEnabled As Boolean, ByVal strDSTDeltaT As String, ByVal strStartWeekday As String, ByVal strStartHH As String, _
                                        ByVal strStartMM As String, ByVal strStartWeekNo As String, ByVal strEndWeekday As String, ByVal strEndHH As String, _
                                        ByVal strEndMM As String, ByVal strEndWeekNo As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Returns True only when cmdCSLW's reply begins with CSLWOK. If the object is busy, the
        ' reply differs or an exception occurs, the function's default False is returned.
        Dim sDSTEnabled As String
        Dim sStartWeekday As String
        Dim sDSTDeltaT As String
        Dim sEndWeekday As String
        Dim sEndWeekNo As String
        Dim sStartWeekNo As String
        Dim sStartHH As String
        Dim sStartMin As String
        Dim sStartMM As String
        Dim sEndHH As String
        Dim sEndMin As String
        Dim sEndMM As String
        Dim strResult As String
        Dim boolResult As Boolean
        strResult = ""
        boolResult = False
        Try
            ' Returning here leaves Busy untouched, because another exchange owns it.
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            'CALCULATING PARAM FOR COMMAND CSLW
            If CommType = "TCPIP" Then
                ' The flag is inverted for the device: disabled sends 01 and enabled sends 00.
                If boolDSTEnabled = False Then
                    sDSTEnabled = "01"
                Else
                    sDSTEnabled = "00"
                End If
                ' The hh:mm text is split by position, characters 1-2 for hours and 4-5 for
                ' minutes, so "02:00" gives sStartHH "02" and sStartMin "00". Prefixing "00" and
                ' keeping the last two characters pads short parts.
                sStartHH = Microsoft.VisualBasic.Right("00" & Mid(strStartHH, 1, 2), 2)
                sStartMin = Microsoft.VisualBasic.Right("00" & Mid(strStartHH, 4, 2), 2)
                ' MO to SA map to 1 to 6. Any other value, such as SU, becomes 0.
                Select Case strStartWeekday
                    Case "MO" : sStartWeekday = "1"
                    Case "TU" : sStartWeekday = "2"
                    Case "WE" : sStartWeekday = "3"
                    Case "TH" : sStartWeekday = "4"
                    Case "FR" : sStartWeekday = "5"
                    Case "SA" : sStartWeekday = "6"
                    Case Else : sStartWeekday = "0"
                End Select
                ' Padded to two digits, so "3" becomes "03". A longer value keeps only its last
                ' two characters, so "123" becomes "23".
                sStartMM = Microsoft.VisualBasic.Right("00" & strStartMM, 2)
                ' "02", "03" and "04" map to 1, 2 and 3, and LAST WEEK maps to 4. Anything else,
                ' for example "01", becomes 0.
                Select Case strStartWeekNo
                    Case "02" : sStartWeekNo = "1"
                    Case "03" : sStartWeekNo = "2"
                    Case "04" : sStartWeekNo = "3"
                    Case "LAST WEEK" : sStartWeekNo = "4"
                    Case Else : sStartWeekNo = "0"
                End Select
                ' The code rises by one for every 15 minutes: "00.30" is 02, "01.00" is 04 and
                ' "03.00" is 12. Any value not listed falls back to 01.
                Select Case strDSTDeltaT
                    Case "00.30" : sDSTDeltaT = "02"
                    Case "00.45" : sDSTDeltaT = "03"
                    Case "01.00" : sDSTDeltaT = "04"
                    Case "01.15" : sDSTDeltaT = "05"
                    Case "01.30" : sDSTDeltaT = "06"
                    Case "01.45" : sDSTDeltaT = "07"
                    Case "02.00" : sDSTDeltaT = "08"
                    Case "02.15" : sDSTDeltaT = "09"
                    Case "02.30" : sDSTDeltaT = "10"
                    Case "02.45" : sDSTDeltaT = "11"
                    Case "03.00" : sDSTDeltaT = "12"
                    Case Else : sDSTDeltaT = "01"
                End Select
                ' The end of the period is encoded exactly like the start.
                sEndHH = Microsoft.VisualBasic.Right("00" & Mid(strEndHH, 1, 2), 2)
                sEndMin = Microsoft.VisualBasic.Right("00" & Mid(strEndHH, 4, 2), 2)
                Select Case strEndWeekday
                    Case "MO" : sEndWeekday = "1"
                    Case "TU" : sEndWeekday = "2"
                    Case "WE" : sEndWeekday = "3"
                    Case "TH" : sEndWeekday = "4"
                    Case "FR" : sEndWeekday = "5"
                    Case "SA" : sEndWeekday = "6"
                    Case Else : sEndWeekday = "0"
                End Select
                sEndMM = Microsoft.VisualBasic.Right("00" & strEndMM, 2)
                Select Case strEndWeekNo
                    Case "02" : sEndWeekNo = "1"
                    Case "03" : sEndWeekNo = "2"
                    Case "04" : sEndWeekNo = "3"
                    Case "LAST WEEK" : sEndWeekNo = "4"
                    Case Else : sEndWeekNo = "0"
                End Select
                ' In TCPIP mode the destination and source are passed on, so the helper can route
                ' the command to a specific device.
                strResult = cmdCSLW(sStartHH, sStartMin, sStartWeekday, sStartMM, sStartWeekNo, sDSTDeltaT, sEndHH, sEndMin, sEndWeekday, sEndMM, sEndWeekNo, sDSTEnabled, CommType, DeviceDestination, DeviceSource)
                If Mid(strResult, 1, 6) = "CSLWOK" Then
                    boolResult = True
                End If
            Else
                ' The serial branch uses the same encoding. It differs only in passing empty
                ' routing strings to cmdCSLW.
                If boolDSTEnabled = False Then
                    sDSTEnabled = "01"
                Else
                    sDSTEnabled = "00"
                End If
                sStartHH = Microsoft.VisualBasic.Right("00" & Mid(strStartHH, 1, 2), 2)
                sStartMin = Microsoft.VisualBasic.Right("00" & Mid(strStartHH, 4, 2), 2)
                Select Case strStartWeekday
                    Case "MO" : sStartWeekday = "1"
                    Case "TU" : sStartWeekday = "2"
                    Case "WE" : sStartWeekday = "3"
                    Case "TH" : sStartWeekday = "4"
                    Case "FR" : sStartWeekday = "5"
                    Case "SA" : sStartWeekday = "6"
                    Case Else : sStartWeekday = "0"
                End Select
                sStartMM = Microsoft.VisualBasic.Right("00" & strStartMM, 2)
                Select Case strStartWeekNo
                    Case "02" : sStartWeekNo = "1"
                    Case "03" : sStartWeekNo = "2"
                    Case "04" : sStartWeekNo = "3"
                    Case "LAST WEEK" : sStartWeekNo = "4"
                    Case Else : sStartWeekNo = "0"
                End Select
                Select Case strDSTDeltaT
                    Case "00.30" : sDSTDeltaT = "02"
                    Case "00.45" : sDSTDeltaT = "03"
                    Case "01.00" : sDSTDeltaT = "04"
                    Case "01.15" : sDSTDeltaT = "05"
                    Case "01.30" : sDSTDeltaT = "06"
                    Case "01.45" : sDSTDeltaT = "07"
                    Case "02.00" : sDSTDeltaT = "08"
                    Case "02.15" : sDSTDeltaT = "09"
                    Case "02.30" : sDSTDeltaT = "10"
                    Case "02.45" : sDSTDeltaT = "11"
                    Case "03.00" : sDSTDeltaT = "12"
                    Case Else : sDSTDeltaT = "01"
                End Select
                sEndHH = Microsoft.VisualBasic.Right("00" & Mid(strEndHH, 1, 2), 2)
                sEndMin = Microsoft.VisualBasic.Right("00" & Mid(strEndHH, 4, 2), 2)
                Select Case strEndWeekday
                    Case "MO" : sEndWeekday = "1"
                    Case "TU" : sEndWeekday = "2"
                    Case "WE" : sEndWeekday = "3"
                    Case "TH" : sEndWeekday = "4"
                    Case "FR" : sEndWeekday = "5"
                    Case "SA" : sEndWeekday = "6"
                    Case Else : sEndWeekday = "0"
                End Select
                sEndMM = Microsoft.VisualBasic.Right("00" & strEndMM, 2)
                Select Case strEndWeekNo
                    Case "02" : sEndWeekNo = "1"
                    Case "03" : sEndWeekNo = "2"
                    Case "04" : sEndWeekNo = "3"
                    Case "LAST WEEK" : sEndWeekNo = "4"
                    Case Else : sEndWeekNo = "0"
                End Select
                strResult = cmdCSLW(sStartHH, sStartMin, sStartWeekday, sStartMM, sStartWeekNo, sDSTDeltaT, sEndHH, sEndMin, sEndWeekday, sEndMM, sEndWeekNo, sDSTEnabled, CommType, "", "")
                If Mid(strResult, 1, 6) = "CSLWOK" Then
                    boolResult = True
                End If
            End If
            Busy = False
            privSetDSTSettings = boolResult

        Catch excpErr As Exception
            ' Busy is cleared on failure so later calls are not locked out. The result stays
            ' False.
            Busy = False
            If boolShowError Then
                MsgBox(excpErr.Message)
            End If
        End Try

    End Function
    '
    '
    '#########################################################
    'NAME: Get  Wt Phone Book
    'INPUT:position - position of phone book (from 1 to 9)
    'OUTPUT: -string  - telephone number or "ERROR" if something wrong
    '############################################
    Private Function privGetWTPhoneBookForTCP(ByVal position As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Returns the phone number at one position, or "ERROR" when busy, when the reply lacks the
        ' expected marker, or on an exception.
        Dim t As System.Threading.Thread
        Dim RxVsPat As String = "=*!" & ControlChars.CrLf
        Dim ReadMessage As String = ""
        Dim TaxAck As Integer
        Dim TxAckMessage As String
        Dim i As Integer
        Dim iend As Integer
        Dim PhoneNumber As String
        TxAckMessage = "ERROR"
        Try
            If Busy = True Then
                Return TxAckMessage
            End If
            Busy = True
            TxMessage = ""
            If CommType = "TCPIP" Then
                ' The TCPIP request wraps the tag and position in a C*SNG frame addressed to
                ' DeviceDestination and terminated with *!.
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=phn-AT&N" & CStr(position) & "*!"
                ' RxON is raised and RxMessage emptied before sending, so the wait loop and the
                ' marker check below see only this exchange's reply.
                RxON = True
                RxMessage = ""
                WriteSerial(CommType)
                t = New System.Threading.Thread(AddressOf ricevi)
                ' The reply terminator "*!" plus CrLf is handed to ricevi as its start parameter.
                t.Start("*!" & ControlChars.CrLf)
                ' There is no timeout. The loop pumps UI messages and re-checks every 200 ms until
                ' RxON becomes False.
                Do While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    'wait
                Loop
                If Me.RxMessage.Contains("PHN:=*!") Then
                    ' The number is the text between the first ";" and the first CrLf. For
                    ' example, with ";" at index 10 and CrLf at 20, Substring(11, 9) is taken and
                    ' trimmed. A missing CrLf gives a negative length, which throws and returns
                    ' "ERROR" from the handler.
                    i = RxMessage.IndexOf(";")
                    iend = RxMessage.IndexOf(ControlChars.CrLf)
                    PhoneNumber = RxMessage.Substring(i + 1, iend - (i + 1)).Trim
                    TxAckMessage = PhoneNumber
                End If
                RxMessage = ""
                Busy = False
            Else
                ' Serial replies come back from cmdPHN_AT_N and are accepted only if their first
                ' TAGSIZE characters equal the expected tag.
                ReadMessage = cmdPHN_AT_N(position, CommType)
                If Mid(ReadMessage, 1, TAGSIZE) = CharUsedForComm & "=phn-AT&N" Then
                    If TaxAck > 1 Then
                        TxAckMessage = privGetWTPhoneBook() & "," & Mid(ReadMessage, TAGSIZE + 2)
                    Else
                        ' TAGSIZE + 2 skips the tag and one separator character. With TAGSIZE 10,
                        ' the value starts at character 12.
                        TxAckMessage = Mid(ReadMessage, TAGSIZE + 2)
                    End If
                Else
                    TxAckMessage = "ERROR"
                End If
                RxMessage = ""
                Busy = False
            End If
            Return TxAckMessage
        Catch ex As Exception
            ' Busy and RxMessage are reset so the next exchange starts clean.
            Busy = False
            RxMessage = ""
            Return "ERROR"
        End Try
    End Function
    ''' <summary>
    ''' Reads positions 1 to 9 and joins them with commas. While busy it returns an empty string
    ''' rather than "ERROR".
    ''' </summary>
    Private Function privGetWTPhoneBook(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim TxAckMessage As String
        Dim TaxAck As Integer
        Dim CTemp As String
        TxAckMessage = ""
        TaxAck = 0
        CTemp = ""
        Try
            If Busy = True Then
                Return CTemp
            End If
            Busy = True
            ' When all nine reads succeed, the result looks like "n1,n2,...,n9", with eight
            ' commas.
            For TaxAck = 1 To 9
                If CommType = "TCPIP" Then
                    TxAckMessage = cmdPHN_AT_N(TaxAck, CommType, DeviceDestination, DeviceSource)
                Else
                    TxAckMessage = cmdPHN_AT_N(TaxAck, CommType)
                End If
                If Mid(TxAckMessage, 1, TAGSIZE) = CharUsedForComm & "=phn-AT&N" Then
                    If TaxAck > 1 Then
                        CTemp = CTemp & "," & Mid(TxAckMessage, TAGSIZE + 2)
                    Else
                        CTemp = Mid(TxAckMessage, TAGSIZE + 2)
                    End If
                Else
                    ' A failed read replaces everything gathered so far with "ERROR". Later
                    ' positions are then appended after it with a comma.
                    CTemp = "ERROR"
                End If
            Next
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
        Return CTemp
    End Function

    ''' <summary>
    ''' Writes one TCPIP phone-book slot in two exchanges. The first sends the position with an
    ''' empty value. The second, only if the first reply contains "PHN:=*!", sends the number.
    ''' Unlike the other methods, it neither checks nor sets Busy.
    ''' </summary>
    Private Function privSetWTPhoneBookTCP(ByVal phoneNumber _
                                           As String, ByVal Position As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim res As Boolean
        Dim t1 As System.Threading.Thread
        Dim t2 As System.Threading.Thread

        res = False
        Try
            TxMessage = ""
            ' The first frame carries "=" with nothing after it, before the *! terminator.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=*!"
            RxON = True
            WriteSerial("TCPIP")
            t1 = New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & ControlChars.CrLf)
            Do While RxON = True
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
                'wait
            Loop

            ' The write frame is sent only when the first exchange answered with the PHN marker.
            If RxMessage.Contains("PHN:=*!") Then
                'Change Message
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=" & phoneNumber & "*!"
                RxON = True
                WriteSerial("TCPIP")
                t2 = New System.Threading.Thread(AddressOf ricevi)
                t2.Start("*!" & ControlChars.CrLf)
                Do While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    'wait
                Loop
                ' Success requires the second reply to carry the marker as well. Any exception
                ' yields False.
                If RxMessage.Contains("PHN:=*!") Then
                    res = True
                End If
            End If

        Catch ex As Exception
            res = False
        End Try

        Return res
    End Function

    '#########################################
    'NAME:set Wt Phone Book
    'INPUT:matrPhoneBook() -array of string with Vox-Numbers
    'OUTPUT:true if set of matrPhoneBook done in WT
    Private Function privSetWTPhoneBook(ByVal matrPhoneBook() As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Writes all nine slots in order, each followed by an IPAW command. It returns True only
        ' if every pair of replies matches, and stops at the first mismatch.
        Dim TxAckMessage As String
        Dim i As Integer
        Dim n As Integer
        Dim boolResult As Boolean
        TxAckMessage = ""
        i = 0
        boolResult = False
        Try
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            ' The array is extended to indices 0 to 8 with empty entries. A four-element array
            ' (UBound 3) gets entries 4 to 8 set to "". ReDim Preserve allocates a new array and
            ' assigns it to this ByVal parameter, so the caller's variable is not replaced.
            ' Entries past index 8 are never sent.
            n = UBound(matrPhoneBook)
            If n < 8 Then
                ReDim Preserve matrPhoneBook(8)
                For i = n + 1 To 8
                    matrPhoneBook(i) = ""
                Next i
            End If
            For i = 0 To 8
                If CommType = "TCPIP" Then
                    ' Phone-book slots are numbered from 1, so index i is written to slot i + 1,
                    ' while cmdIPAW receives i itself.
                    TxAckMessage = cmdPHN_AT_Z(i + 1, matrPhoneBook(i), CommType, DeviceDestination, DeviceSource)
                    ' The reply prefix is upper-cased before comparing, so the tag matches
                    ' regardless of letter case.
                    If UCase(Mid(TxAckMessage, 1, TAGSIZE)) = CharUsedForComm & "=PHN-AT&Z" Then
                        System.Windows.Forms.Application.DoEvents()
                        TxAckMessage = cmdIPAW(i, "0", CommType, DeviceDestination, DeviceSource)
                        If UCase(Mid(TxAckMessage, 1, 6)) = "IPAWOK" Then
                            System.Windows.Forms.Application.DoEvents()
                        Else
                            ' Any failed step clears Busy and leaves through Exit Function, which
                            ' returns the default False.
                            boolResult = False
                            Busy = False
                            Exit Function
                        End If
                    Else
                        boolResult = False
                        Busy = False
                        Exit Function
                    End If
                Else
                    TxAckMessage = cmdPHN_AT_Z(i + 1, matrPhoneBook(i), CommType)
                    If UCase(Mid(TxAckMessage, 1, TAGSIZE)) = CharUsedForComm & "=PHN-AT&Z" Then
                        System.Windows.Forms.Application.DoEvents()
                        TxAckMessage = cmdIPAW(i, "0", CommType)
                        If UCase(Mid(TxAckMessage, 1, 6)) = "IPAWOK" Then
                            System.Windows.Forms.Application.DoEvents()
                        Else
                            boolResult = False
                            Busy = False
                            Exit Function
                        End If
                    Else
                        boolResult = False
                        Busy = False
                        Exit Function
                    End If
                End If
            Next
            ' Reached only after all nine slots and their IPAW commands succeed.
            boolResult = True
            Busy = False
        Catch excpErr As Exception
            Busy = False
            If boolShowError Then
                MsgBox(excpErr.Message)
            End If
        End Try
        Return boolResult
    End Function 'privSetWTPhoneBook

    Private Function privSetWTPhoneBookItem(ByVal phoneNumber As String, ByVal Position As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Writes a single phone-book slot while holding Busy, and returns True when the device
        ' confirms the write.
        Dim TxAckMessage As String
        Dim TaxAck As Integer
        Dim boolResult As Boolean
        Dim t1 As System.Threading.Thread
        Dim t2 As System.Threading.Thread
        TxAckMessage = ""
        TaxAck = 0
        boolResult = False
        Try
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            If CommType = "TCPIP" Then
                TxMessage = ""
                ' TCPIP uses the same two-step exchange as privSetWTPhoneBookTCP. It first sends
                ' the position with an empty value, then sends the number only if the PHN marker
                ' came back.
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=*!"
                RxON = True
                WriteSerial("TCPIP")
                t1 = New System.Threading.Thread(AddressOf ricevi)
                t1.Start("*!" & ControlChars.CrLf)
                Do While RxON = True
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    'wait
                Loop
                If RxMessage.Contains("PHN:=*!") Then
                    'Change Message
                    TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-AT&Z" & Position & "=" & phoneNumber & "*!"
                    RxON = True
                    WriteSerial("TCPIP")
                    t2 = New System.Threading.Thread(AddressOf ricevi)
                    t2.Start("*!" & ControlChars.CrLf)
                    Do While RxON = True
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(200)
                        'wait
                    Loop
                    ' Both replies must contain the marker for success.
                    If RxMessage.Contains("PHN:=*!") Then
                        boolResult = True
                    End If
                End If
            Else
                ' Over serial, one cmdPHN_AT_Z call suffices, and success is judged by the
                ' upper-cased tag prefix.
                TxAckMessage = cmdPHN_AT_Z(Position, phoneNumber, CommType)
                If UCase(Mid(TxAckMessage, 1, TAGSIZE)) = CharUsedForComm & "=PHN-AT&Z" Then
                    System.Windows.Forms.Application.DoEvents()
                    boolResult = True
                Else
                    boolResult = False
                    Busy = False
                    Exit Function
                End If
            End If
            Busy = False
        Catch excpErr As Exception
            Busy = False
            If boolShowError Then
                MsgBox(excpErr.Message)
            End If
        End Try

        Return boolResult
    End Function

    Private Function privGetWTSIMNumber(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Returns the SIM number text, "ERROR" if the reply prefix is wrong, or an empty string
        ' when busy or on an exception.
        Dim TxAckMessage As String
        TxAckMessage = ""
        privGetWTSIMNumber = ""
        Try
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            If CommType = "TCPIP" Then
                TxAckMessage = cmdMSISDN(CommType, DeviceDestination, DeviceSource)
            Else
                TxAckMessage = cmdMSISDN(CommType)
            End If
            ' The prefix is eight characters: CharUsedForComm followed by the seven characters of
            ' "<MSISDN".
            If Mid(TxAckMessage, 1, 8) = CharUsedForComm & "<MSISDN" Then
                ' The value is taken from character TAGSIZE onward, so that many leading
                ' characters of the reply are cut off.
                privGetWTSIMNumber = Mid(TxAckMessage, TAGSIZE)
            Else
                privGetWTSIMNumber = "ERROR"
            End If
            Busy = False
        Catch excpErr As Exception
            Busy = False
            If boolShowError Then
                MsgBox(excpErr.Message)
            End If
        End Try

    End Function
    Private Function privSetWTSIMNumber(ByVal strSIMNumber As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Stores a new SIM number and returns True only if the device acknowledges it.
        Dim TxAckMessage As String
        TxAckMessage = ""
        privSetWTSIMNumber = False
        Try
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            If CommType = "TCPIP" Then
                ' Over TCPIP, the MSISDNWOK acknowledgement alone is enough.
                TxAckMessage = cmdMSISDNW(strSIMNumber, CommType, DeviceDestination, DeviceSource)
                If Mid(TxAckMessage, 1, 9) = "MSISDNWOK" Then
                    privSetWTSIMNumber = True
                End If
            Else
                TxAckMessage = cmdMSISDNW(strSIMNumber, CommType)
                If Mid(TxAckMessage, 1, 9) = "MSISDNWOK" Then
                    ' Over serial, the device is also rebooted after the write, and both MSISDNWOK
                    ' and REBOOTOK must come back for True.
                    TxAckMessage = cmdREBOOT(CommType)
                    If Mid(TxAckMessage, 1, 8) = "REBOOTOK" Then
                        privSetWTSIMNumber = True
                    End If
                End If
            End If
            Busy = False

        Catch excpErr As Exception
            Busy = False
            If boolShowError Then
                MsgBox(excpErr.Message)
            End If
        End Try

    End Function

End Class
