' Configures when and how a remote unit sends its readings over GPRS, builds the command for the
' device's protocol generation, and returns whether the settings were accepted. For the TCPIP
' link, one >CGP command is built and then either queued in matrCmdSMS or written with
' WriteSerial, with a ricevi thread collecting the reply. For other links, the firmware number
' decides the route. It comes from privDeviceFw or from cmdVER, and selects either one cmdCGPW
' call or a chain of cmdGDW register writes. The shared Busy flag stops a second call from
' starting while one is running.
Imports System.IO.Ports.SerialPort
Imports System.Threading
Imports System.Net.Sockets
Imports System.Math
Imports System.Windows.Forms


Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "INIZIO DICHIARAZIONI"

#End Region

#Region "PRIVATE"
    ''' <summary>
    ''' Returns True only when the device acknowledges the settings, or when the TCPIP command has
    ''' been queued for SMS. GPRSMode "P2P" enables scheduled transfers, "FTP" is refused, and any
    ''' other value selects monitoring with fixed defaults. strTimeMode "WEEKLY" expects a
    ''' two-letter day and "MONTHLY" one of the matrMonth texts; any other mode treats strTimeValue
    ''' as a number. strReadingsNo is a decimal count and strStartTime is HH:MM or HH.MM.
    ''' </summary>
    Private Function privSetGPRSSettings(ByVal GPRSMode As String, ByVal boolScheduleByReadingsON As Boolean, ByVal strReadingsNo As String, ByVal boolScheduleByTimeON As Boolean, ByVal strTimeMode As String, ByVal strTimeValue As String, ByVal strStartTime As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "", Optional ByVal boolSMS As Boolean = False) As Boolean
        Dim i As Integer
        Dim boolP2PMode As Boolean
        Dim boolFtpMode As Boolean
        Dim boolSettingsOK As Boolean
        Dim boolWDSettingsOK As Boolean
        Dim strGDWString As String = ""
        Dim strVisibility As String = ""
        Dim strOldTime As String = ""
        ' Only the older-firmware path matches against matrTimePeriod, so there the time choice
        ' must equal one of these texts exactly.
        Dim matrTimePeriod() As String = {"00.05 HH.NN", "00.10 HH.NN", "00.15 HH.NN", "00.20 HH.NN", "00.25 HH.NN", "00.30 HH.NN", "00.35 HH.NN", "00.40 HH.NN", "00.45 HH.NN", "00.50 HH.NN", "00.55 HH.NN", "01.00 HH.NN", "02.00 HH.NN", "03.00 HH.NN", "04.00 HH.NN", "06.00 HH.NN", "08.00 HH.NN", "12.00 HH.NN", "24.00 HH.NN"}
        Dim matrDayWeek() As String = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}
        Dim matrMonth() As String = {"1st day of month", "15th day of month", "Last day of month"}

        Dim strGPRSperiod As String
        Dim strWDMonthString As String
        Dim strTHOLDString As String
        Dim strReplyGPRSLetter As String

        boolP2PMode = False
        boolFtpMode = False
        boolWDSettingsOK = False
        boolSettingsOK = False
        Try
            'inizio controlli
            If Busy = True Then GoTo OutFunction
            Busy = True

            ' The TCPIP branch never reaches the firmware check below, because every path through
            ' it either returns or jumps to EndFunction.
            If CommType = "TCPIP" Then
                'monitoring
                strGPRSperiod = "07"

                boolSettingsOK = False
                TxMessage = ""

                'gestione default
                If strStartTime = "" Then strStartTime = "00:00" 'STARTING PERIOD ALWAYS 1M

                'imposto il period
                'GPRS setting => >CGP<Work mode>[<ON/OFF switch>]<TT><THOLDX><THOLDY>#<period>[<readings number>]*!
                '>CGP0:XXXXXXXXXXX# quando modem su unità off
                '>CGP0:3FFF00:00FFFFXX*! quando modem su unità on
                '>CGP1: quando modem su unità p2p
                '>CGP1:ERR00* quando modem su unità p2p configurato ok
                '(TT = 3FFF indica che COMM TX THRESHOLD non settata e quindi che il trasferimento deve avvenire per tempo)
                '(THOLDX = THOLDY = 0 indica che shutdown checks disabilitati)
                '(period = 00:00 indica primo periodo della giornata)
                '(#readings = FFFF indica che non è left lettura e quindi che il trasferimento segue la TT)

                'P2P,FTP,MONITORING
                If GPRSMode = "FTP" Then
                    'ftp
                    boolSettingsOK = CBool("ERROR")
                    Busy = False
                    Exit Function
                Else
                    strReplyGPRSLetter = ">CGP"
                    If GPRSMode = "P2P" Then
                        'p2p mode
                        strReplyGPRSLetter = strReplyGPRSLetter & "1#"
                    Else
                        'monitoring
                        strReplyGPRSLetter = strReplyGPRSLetter & "0#" & "3FFF00:00FFFF"
                        ' Monitoring skips the scheduling fields, so its command is always
                        ' >CGP0#3FFF00:00FFFF followed by period 07.
                        GoTo INPUTEND
                    End If
                End If

                'time comm treshold
                If strTimeValue = "" Then strTimeValue = "3FFF"
                ' The TT field is four hex characters. Weekly and monthly schedules leave it at
                ' 3FFF and carry their choice in strGPRSperiod instead.
                If boolScheduleByTimeON = False Then
                    '3FFF scheduling comm not enabled
                    strReplyGPRSLetter = strReplyGPRSLetter & "3FFF"
                Else
                    If strTimeMode = "WEEKLY" Then
                        strReplyGPRSLetter = strReplyGPRSLetter & "3FFF"
                        For i = 0 To matrDayWeek.Count - 1
                            If matrDayWeek(i).ToString = strTimeValue Then
                                ' The weekday becomes "0" plus its index from Sunday, for example
                                ' "WE" gives "03". The monthly choices below give "8" plus their
                                ' index from 1, for example "Last day of month" gives "83". An unmatched
                                ' value keeps "07".
                                strGPRSperiod = "0" & i
                                Exit For
                            End If
                        Next
                    Else
                        If strTimeMode = "MONTHLY" Then
                            strReplyGPRSLetter = strReplyGPRSLetter & "3FFF"
                            For i = 0 To matrMonth.Count - 1
                                If matrMonth(i).ToString = strTimeValue Then
                                    strGPRSperiod = "8" & (i + 1)
                                    Exit For
                                End If
                            Next
                        Else
                            ' An hour count is converted to hex and padded, for example "24"
                            ' becomes "18" and then "0018".
                            If strTimeValue <> "3FFF" Then strTimeValue = Hex(strTimeValue)
                            strReplyGPRSLetter = strReplyGPRSLetter & strTimeValue.PadLeft(4, "0"c)
                        End If
                    End If
                End If

                'starting time
                strStartTime = Replace(strStartTime, ".", ":")
                ' The start time is appended as given after the dot swap, so "6.30" would go out
                ' as "6:30" without padding.
                strReplyGPRSLetter = strReplyGPRSLetter & strStartTime

                'readings left
                If boolScheduleByReadingsON = False Then
                    strReplyGPRSLetter = strReplyGPRSLetter & "FFFF"
                Else
                    ' Readings are also sent in hex, for example 300 becomes "12C" and then
                    ' "012C".
                    strReadingsNo = Hex(strReadingsNo)
                    strReplyGPRSLetter = strReplyGPRSLetter & strReadingsNo.PadLeft(4, "0"c)
                End If

INPUTEND:
                ' In SMS mode the command is appended to matrCmdSMS with CharUsedForComm in front
                ' and no *! terminator. Nothing is sent, and the result is True.
                If boolSMS = True Then
                    'bufferizzo il comando
                    ReDim Preserve matrCmdSMS(0 To UBound(matrCmdSMS) + 1)
                    matrCmdSMS(UBound(matrCmdSMS)) = CharUsedForComm & strReplyGPRSLetter & strGPRSperiod
                    boolSettingsOK = True
                    GoTo EndFunction
                Else
                    'non in SMS
                    strReplyGPRSLetter = strReplyGPRSLetter & strGPRSperiod & "*!"

                    TxMessage = ""
                    ' Example for P2P with a 24-hour schedule starting at 06:00 and no readings
                    ' limit: C*SNG, the destination and CharUsedForComm, followed by
                    ' >CGP1#001806:00FFFF07*!.
                    TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & strReplyGPRSLetter
                    ' RxON is raised before writing so that the wait loop below holds until the
                    ' receiver thread clears it.
                    RxON = True
                    WriteSerial(CommType)

                    'aspetto la risposta
                    Dim tRcv As New Threading.Thread(AddressOf ricevi)
                    ' ricevi is given the reply terminator to look for: *! followed by CR LF.
                    tRcv.Start("*!" & vbCrLf)
                    ' The UI thread pumps messages every 400 ms while it waits. The loop has no
                    ' timeout of its own and ends only when RxON becomes False.
                    Do While RxON = True
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(400)
                    Loop

                    ' Success is judged only by the acknowledgement text found in RxMessage.
                    If RxMessage.Contains("CGP:>*!") = True Then
                        boolSettingsOK = True
                    End If

                    Busy = False
                    Return boolSettingsOK
                End If

            End If

            'check of fw vers
            Dim ris As String = ""
            Dim PosPoint1 As Integer = 0

            Dim PosPoint2 As Integer = 0
            Dim PosStart As Integer


            ' A cached privDeviceFw gets the same " ->" suffix as the cmdVER reply, so both are
            ' parsed the same way.
            If privDeviceFw = "" Then
                ris = cmdVER(CommType, True, "", "")

            Else
                ris = privDeviceFw & " ->"
            End If

            If ris <> "" Then
                PosPoint1 = InStr(ris, ".")
                If PosPoint1 > 0 Then
                    ' Cerco il secondo punto
                    PosPoint2 = InStr(PosPoint1 + 1, ris, ".")
                    If PosPoint2 > 0 Then
                        ' Calcolo la posizione d'inizio a partire dal secondo punto
                        PosStart = InStr(PosPoint2 + 1, ris, " ->")

                        ' Only the part between the second dot and " ->" is kept. For "2.05.118
                        ' ->" the dots are at 2 and 5 and " ->" starts at 9, so Mid takes three
                        ' characters from position 6 and gives "118".
                        ris = Mid(ris, PosPoint2 + 1, PosStart - PosPoint2 - 1)
                        ' Ora mi riduco a dover togliere due punti e avere a disposizione la stringa da confrontare
                        ris = Replace(ris, ".", "")
                    Else
                        boolSettingsOK = CBool("ERROR")
                        Busy = False
                        Exit Function
                    End If
                End If
            Else
                boolSettingsOK = CBool("ERROR")
                Busy = False
                Exit Function
            End If

            ' Effettuo i test finali sulla stringa:
            If CInt(ris) >= CnstIntFwNewVersion Then


                'GPRS Mode 
                strTHOLDString = "0"
                ' Newer firmware receives everything in one cmdCGPW call. TT defaults to 3FFF and
                ' the period to 07 until the schedule overrides them.
                strWDMonthString = "3FFF"
                strGPRSperiod = "07"

                'imposto il period
                'GPRS setting =>CGPW<Work mode><ON/OFF switch><TT><THOLDX><THOLDY>#<period>[<readings number>]*!
                '(TT = 3FFF indica che COMM TX THRESHOLD non settata e quindi che il trasferimento deve avvenire per tempo)
                '(THOLDX = THOLDY = 0 indica che shutdown checks disabilitati)
                '(period = 00:00 indica primo periodo della giornata)
                '(#readings = FFFF indica che non è left lettura e quindi che il trasferimento segue la TT)

                'P2P,FTP,MONITORING
                If GPRSMode = "FTP" Then
                    'ftp
                    boolSettingsOK = CBool("ERROR")
                    Busy = False
                    Exit Function
                Else
                    If GPRSMode = "P2P" Then
                        'p2p
                        boolP2PMode = True
                        boolFtpMode = False
                        ' strTHOLDString here is the work-mode digit passed first to cmdCGPW: 1
                        ' for P2P, 0 for monitoring.
                        strTHOLDString = "1"
                    Else
                        boolP2PMode = False
                        boolFtpMode = False
                        strTHOLDString = "0"

                        'test hour & week use
                        strWDMonthString = "3FFF"
                        ' Monitoring replaces whatever schedule the caller passed with fixed
                        ' values, then goes straight to Sistema.
                        strStartTime = "00:00"
                        strReadingsNo = "FFFF"
                        strGPRSperiod = "07"

                        'validazione ok
                        GoTo Sistema
                    End If
                End If

                'validazione ok

                'time comm treshold
                If strTimeValue = "" Then strTimeValue = "3FFF"
                If boolScheduleByTimeON = False Then
                    '3FFF scheduling comm not enabled
                    strWDMonthString = "3FFF"
                Else
                    If strTimeMode = "WEEKLY" Then
                        strWDMonthString = "3FFF"
                        For i = 0 To matrDayWeek.Count - 1
                            If matrDayWeek(i).ToString = strTimeValue Then
                                strGPRSperiod = "0" & i
                                Exit For
                            End If
                        Next
                    Else
                        If strTimeMode = "MONTHLY" Then
                            strWDMonthString = "3FFF"
                            For i = 0 To matrMonth.Count - 1
                                If matrMonth(i).ToString = strTimeValue Then
                                    strGPRSperiod = "8" & (i + 1)
                                    Exit For
                                End If
                            Next
                        Else
                            'hours
                            Try
                                ' A zero hour count is turned into 3FFF, the value for no
                                ' threshold. A non-numeric value passes the inner Catch unchanged.
                                If CInt(strTimeValue) = 0 Then
                                    strTimeValue = "3FFF"
                                End If
                            Catch ex As Exception
                                Application.DoEvents()
                            End Try

                            If strTimeValue <> "3FFF" Then strTimeValue = Hex(strTimeValue)
                            ' Example: "12" becomes Hex "C" and is padded to "000C".
                            strWDMonthString = strTimeValue.PadLeft(4, "0"c)
                        End If
                    End If
                End If

                'readings left
                If boolScheduleByReadingsON = False Then
                    strReadingsNo = "FFFF"
                Else
                    If strReadingsNo = "" Then strReadingsNo = "FFFF"
                    Try
                        If CInt(strReadingsNo) = 0 Then
                            strReadingsNo = "FFFF"
                        Else
                            'left readings
                            strReadingsNo = Right("0000" & Hex(strReadingsNo), 4)
                        End If
                    Catch ex As Exception
                        Application.DoEvents()
                    End Try
                End If

Sistema:

                'starting time
                If strStartTime = "" Then strStartTime = "00:00"

                ' Hour and minute are read from fixed positions 1-2 and 4-5, so "07:30" and
                ' "07.30" both give "07" and "30". The readings value is padded again to four
                ' characters. Success requires the reply to begin with CGPWOK.
                strGDWString = cmdCGPW(strTHOLDString, strWDMonthString, Right("00" & CInt(Mid(strStartTime, 1, 2)), 2), Right("00" & CInt(Mid(strStartTime, 4, 2)), 2), Right("0000" & strReadingsNo, 4), strGPRSperiod, CommType, "", "")
                If Mid(strGDWString, 1, 6) = "CGPWOK" Then
                    boolSettingsOK = True
                End If
            Else
                'vecchi fw
                '-----------------------------------------------------------------------------

                'starting time
                If strStartTime = "" Then strStartTime = "00.00"

                'GPRS Mode
                If GPRSMode = "P2P" Then
                    ' Older firmware learns the mode from a visibility value computed further
                    ' down, not from a mode digit.
                    boolP2PMode = True
                    boolFtpMode = False
                Else
                    If GPRSMode = "FTP" Then
                        boolP2PMode = False
                        boolFtpMode = True
                    Else
                        boolP2PMode = False
                        boolFtpMode = False
                    End If
                End If

                If boolScheduleByTimeON = True Then
                    If strTimeMode = "WEEKLY" Then
                        strVisibility = "255"
                        strOldTime = "007" '0=domenica,255=mai(sempre),127=lunedi,63=martedi,31=mercoledi,15=giovedi,7=venerdi,3=sabato,1=domenica,2=lunedi

                        For i = 0 To UBound(matrDayWeek)
                            If matrDayWeek(i) = strTimeValue Then
                                ' A weekday is sent as its three-digit index, for example "WE"
                                ' becomes "003".
                                strOldTime = Right("000" & i, 3)
                                Exit For
                            End If
                        Next 'i
                    Else
                        If strTimeMode = "MONTHLY" Then
                            strVisibility = "255"
                            strOldTime = "007" '0=domenica,255=mai(sempre),127=lunedi,63=martedi,31=mercoledi,15=giovedi,7=venerdi,3=sabato,1=domenica,2=lunedi

                            For i = 0 To UBound(matrMonth)
                                If matrMonth(i) = strTimeValue Then
                                    ' Monthly choices are offset by 128, so "Last day of month"
                                    ' becomes "130".
                                    strOldTime = Right("000" & (i + 128), 3)
                                    Exit For
                                End If
                            Next 'i
                        Else
                            strVisibility = "255"
                            For i = 0 To UBound(matrTimePeriod)
                                If matrTimePeriod(i) = strTimeValue Then
                                    ' The period value is the one-based position in
                                    ' matrTimePeriod. For example, "01.00 HH.NN" is index 11 and
                                    ' gives "012". An unmatched value keeps "255".
                                    strVisibility = Right("000" & i + 1, 3)
                                    Exit For
                                End If
                            Next 'i
                            strOldTime = "007"
                        End If
                    End If
                Else
                    ' Without time scheduling, both values fall back to their defaults.
                    strVisibility = "255"
                    strOldTime = "007"
                End If

                ' The four register writes run in order, and each runs only if the previous reply
                ' starts with the expected OK prefix. Any failure leaves boolWDSettingsOK False,
                ' which skips the readings write.
                strGDWString = cmdGDW("D", Right(cnstGPRSPeriod, 6), "000001", strVisibility, CommType, "", "")
                If Mid(strGDWString, 1, 6) = "GDDWOK" Then
                    'abilito o disabilito la comunicazione gprs
                    strVisibility = Right("000" & ((CInt(boolP2PMode) * -16) + (CInt(boolFtpMode) * -2) + 1), 3)
                    strGDWString = cmdGDW("D", Right(cnstGPRSVisibility, 6), "000001", strVisibility, CommType, "", "")
                    If Mid(strGDWString, 1, 6) = "GDDWOK" Then
                        strGDWString = cmdGDW("D", Right(cnstGPRSMonthDay, 6), "000001", strOldTime, CommType, "", "")
                        If Mid(strGDWString, 1, 6) = "GDDWOK" Then
                            'imposto il period
                            'GPRS setting 
                            'GDH0x9AA0000002:71XXFF00:00XXXX000007 
                            'GDHWOK35YYYY in risposta
                            'XXFF setta local channel comm threshold su FF (always) e disabilita shutdown check su 00
                            '(THOLDX = THOLDY = 0 indica che shutdown checks disabilitati)
                            'YYYY indica il last cnst definito dal minimal period e dai label del packet height 


                            strTHOLDString = Right("00" & CInt(Mid(strStartTime, 1, 2)), 2) & Right("00" & CInt(Mid(strStartTime, 4, 2)), 2)
                            ' The sync time is sent as four digits HHMM, for example 07:30 becomes
                            ' "0730".
                            strGDWString = cmdGDW("H", Right(cnstGPRSSyncTimeHH, 6), "000002", strTHOLDString, CommType, "", "")
                            If Mid(strGDWString, 1, 6) = "GDHWOK" Then
                                boolWDSettingsOK = True
                            End If
                        End If
                    End If
                End If

                If boolWDSettingsOK = True Then
                    ''''''''''''''''''''''''''''''''''''''''
                    If boolScheduleByReadingsON = True Then
                        If strReadingsNo = "" Then strReadingsNo = "0"
                        ' Example: 100 readings gives Hex "64", padded to "0064". Zero or an empty
                        ' value ends up as FFFF.
                        strTHOLDString = Right("0000" & Hex(CInt(strReadingsNo)), 4)
                        If strTHOLDString = "0000" Then strTHOLDString = Hex(65535)
                    Else
                        strTHOLDString = Hex(65535)
                    End If
                    strGDWString = cmdGDW("H", Right(cnstGPRSNumLettH, 6), "000002", strTHOLDString, CommType, "", "")
                    If Mid(strGDWString, 1, 6) = "GDHWOK" Then
                        boolSettingsOK = True
                    End If
                End If
            End If

' Both the SMS queueing path and the normal end of the firmware paths reset Busy here.
EndFunction:
            'reset
            Busy = False

        Catch ex As Exception
            'reset
            Busy = False
            ' Errors are shown only when boolShowError is set. After an exception the function
            ' returns whatever boolSettingsOK had reached, normally False.
            If boolShowError = True Then MsgBox(ex.Message)
        End Try

OutFunction:
        Return boolSettingsOK
    End Function
#End Region

End Class
