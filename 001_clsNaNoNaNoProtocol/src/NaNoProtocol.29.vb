' Reads a device's GPRS transmission settings and turns them into one comma-separated line that
' starts with P2P, FTP or NO GPRS, or is just ERROR. Over TCPIP a single request goes out through
' WriteSerial, a receiving thread is started, and the fixed-width reply after "CGP:" is sliced by
' offset. On other links the firmware number, taken from privDeviceFw or from cmdVER, picks the
' route. At or above CnstIntFwNewVersion one cmdCGP reply is decoded; below it, mode, period, day,
' sync time and reading count are read one at a time with cmdGD. The shared Busy flag keeps calls
' from overlapping and is cleared on every exit after it has been set, including the Catch.
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Math
Imports System.Data.SqlClient


Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    ''' <summary>
    ''' Returns "" when another call holds Busy, "ERROR" when a reply is missing, malformed or
    ''' throws, and otherwise the settings line. DeviceDestination is placed only in the TCPIP
    ''' request.
    ''' </summary>
    Private Function privGetGPRSSettings(Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String

        ' Starts empty, so a call turned away by Busy returns "" rather than "ERROR".
        Dim ReturnGPRS_Description As String = "" 'RESPONSE DESCRIPTION

        Dim BoolResult As Boolean

        Dim TransactionID As String = ""
        Dim cnstStr As String = ""
        Dim GPRSMode As String = ""
        ' Holds either formatted text such as "01.30 HH.NN" (new firmware) or an index string into
        ' arrTimeIntervals (old firmware).
        Dim TimeInterval As String = "" 'time in hour.minute for schedule daily
        Dim SyncTime As String = ""
        Dim Day As String 'day of the week for schedule weekly
        Dim DayNumber As String 'Day number

        'boolean variables about the parameter settings
        Dim boolSchedulingByTime As Boolean = False 'tag to sideline next action in case of error
        Dim boolSchedulingByTime_Daily As Boolean = False 'tag to sideline next action in case of error
        Dim boolSchedulingByTime_Weekly As Boolean = False 'tag to sideline next action in case of error
        Dim boolSchedulingByTime_Monthly As Boolean = False 'tag to sideline next action in case of error
        Dim boolSchedulingByRadio As Boolean = False 'tag to sideline next action in case of error
        Dim CommReadings As String

        DayNumber = ""
        Day = ""
        CommReadings = ""

        ' Nineteen entries: old-firmware period code n (1 to 19) selects entry n-1, so code 1
        ' gives "00.05 HH.NN" and code 19 gives "24.00 HH.NN".
        Dim arrTimeIntervals() As String = {"00.05 HH.NN", "00.10 HH.NN", "00.15 HH.NN", "00.20 HH.NN", "00.25 HH.NN", "00.30 HH.NN", "00.35 HH.NN", "00.40 HH.NN", "00.45 HH.NN", "00.50 HH.NN", "00.55 HH.NN", _
                                                "01.00 HH.NN", "02.00 HH.NN", "03.00 HH.NN", "04.00 HH.NN", "06.00 HH.NN", "08.00 HH.NN", "12.00 HH.NN", "24.00 HH.NN"}
        Dim arrWeekDays() As String = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}
        ' Indexed 0 to 2. New firmware gets that index by subtracting 1 from a digit of 1 to 3,
        ' and old firmware by subtracting 128 from a code of 128 to 130.
        Dim arrMonthDay() As String = {"1st day of month", "15th day of month", "Last day of month"}

        ' Decimal values of the old-firmware period code and month-day code.
        Dim cnstCstReading As Integer = 0
        Dim cnstCstReading2 As Integer = 0

        'TO AVOID MULTIPLE EXECUTION OF THE FUNCTION
        Try
            ' A second caller jumps straight to CloseFunction without touching Busy, which still
            ' belongs to the running call.
            If Busy Then GoTo CloseFunction
            Busy = True

            If CommType = "TCPIP" Then
                TxMessage = ""
                ReturnGPRS_Description = "ERROR"
                BoolResult = False


                ' The request names the destination device and asks for CGP. The reply is then
                ' searched for the matching "CGP:" tag.
                TxMessage = "C" & "*" & "SNG" & DeviceDestination & CharUsedForComm & "<" & "CGP" & "*" & "!"

                ' RxON is raised before writing so that the wait loop below holds until the
                ' receive side lowers it. This method never lowers it itself.
                RxON = True
                WriteSerial(CommType)

                ' ricevi runs on its own thread and gets the "*!" plus CR LF text as its start
                ' argument, while this thread keeps the message loop running.
                Dim threadReceive As New System.Threading.Thread(AddressOf ricevi)
                threadReceive.Start("*" & "!" & Chr(13) & Chr(10))

                ' Polls every 200 ms with no timeout of its own, so the return depends entirely on
                ' RxON being cleared.
                While RxON
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                End While

                ' An empty reply, or one without a long enough "CGP:" section, leaves the result
                ' as "ERROR".
                If Not RxMessage = "" Then

                    Dim IndexOf_CGP As Integer = RxMessage.IndexOf("CGP:")

                    ' Fields are read up to offset 20 from the tag: mode at 4, hex at 6 to 9, five
                    ' characters at 10 to 14, hex at 15 to 18, and digits at 19 and 20. That is
                    ' why 21 characters are required.
                    If IndexOf_CGP >= 0 AndAlso RxMessage.Substring(IndexOf_CGP).Length >= 21 Then

                        If RxMessage.Substring(IndexOf_CGP + 4, 1) = "1" Then

                            ReturnGPRS_Description = "P2P"
                            ' Skips "CGP:", the mode digit and the one character after it.
                            IndexOf_CGP = IndexOf_CGP + 6

                            If RxMessage.Substring(IndexOf_CGP, 4) <> "3FFF" Then
                                ' Hex text becomes decimal, for example "003C" becomes 60. Any
                                ' value other than 3FFF also sets BoolResult, which later forces
                                ' the DAILY label.
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & CInt("&H" & (RxMessage.Substring(IndexOf_CGP, 4)))
                                BoolResult = True
                            Else
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & "0"
                            End If

                            IndexOf_CGP = IndexOf_CGP + 4

                            ' These five characters are copied as they are, without parsing.
                            ReturnGPRS_Description = ReturnGPRS_Description & "," & RxMessage.Substring(IndexOf_CGP, 5)
                            IndexOf_CGP = IndexOf_CGP + 5

                            If RxMessage.Substring(IndexOf_CGP, 4) <> "FFFF" Then
                                ' FFFF marks no value and is written as 0.
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & CInt("&H" & (RxMessage.Substring(IndexOf_CGP, 4)))
                            Else
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & "0"
                            End If
                            IndexOf_CGP = IndexOf_CGP + 4

                            ' A real value in the first hex field takes priority. The period
                            ' digits at offsets 19 and 20 are examined only when that field was
                            ' 3FFF.
                            If BoolResult Then
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & "DAILY" & ","
                            ElseIf RxMessage.Substring(IndexOf_CGP, 1) = "0" Then
                                If RxMessage.Substring(IndexOf_CGP + 1, 1) <> "7" Then
                                    ' Digit n selects arrWeekDays(n), e.g. "1" gives "MO". A
                                    ' digit of "7" means no weekly day and leaves the period
                                    ' fields empty.
                                    ReturnGPRS_Description = ReturnGPRS_Description & "," & "WEEKLY" & "," & arrWeekDays(CInt(RxMessage.Substring(IndexOf_CGP + 1, 1)))
                                Else
                                    ReturnGPRS_Description = ReturnGPRS_Description & "," & "," & ","
                                End If
                            ElseIf RxMessage.Substring(IndexOf_CGP, 1) = "8" Then
                                ' A second digit of 1 to 3 maps to arrMonthDay 0 to 2, for example
                                ' "82" gives "15th day of month". A first digit other than 0 or 8
                                ' appends nothing.
                                ReturnGPRS_Description = ReturnGPRS_Description & "," & "MONTHLY" & "," & arrMonthDay(CInt(RxMessage.Substring(IndexOf_CGP + 1, 1)) - 1)
                            End If

                        Else
                            ' Any mode digit other than "1" reports NO GPRS with no further
                            ' fields.
                            ReturnGPRS_Description = "NO GPRS"

                        End If

                    End If

                End If

                ' The TCPIP route ends here and never reaches the firmware checks below.
                Busy = False
                Return ReturnGPRS_Description
            End If


            Dim FW_Version As String = ""

            Dim FW_Version_Number As String = 0
            Dim IndexOfDot1 As Integer
            Dim IndexOfDot2 As Integer
            Dim IndexOfSpace As Integer

            ' A cached privDeviceFw gets " ->" appended so it parses the same way as cmdVER
            ' output, whose version number the parser expects to end at " ->".
            If privDeviceFw = "" Then
                FW_Version = cmdVER(CommType, True, "", "")
            Else
                FW_Version = privDeviceFw & " ->"
            End If

            If Not FW_Version = "" Then
                ' Worked example: for "X1.2.34 ->" the dots are at 3 and 5 and " ->" is at 8, so
                ' Mid(…, 6, 2) gives "34", which is then compared as 34.
                IndexOfDot1 = InStr(FW_Version, ".")
                ' With no dot at all, the whole string goes on to CInt. A non-numeric value throws
                ' there and the Catch returns ERROR.
                If IndexOfDot1 > 0 Then
                    IndexOfDot2 = InStr(IndexOfDot1 + 1, FW_Version, ".")
                    If IndexOfDot2 > 0 Then
                        IndexOfSpace = InStr(IndexOfDot2 + 1, FW_Version, " ->")
                        FW_Version = Mid(FW_Version, IndexOfDot2 + 1, IndexOfSpace - IndexOfDot2 - 1)
                        FW_Version = Replace(FW_Version, ".", "")
                    Else
                        ReturnGPRS_Description = "ERROR"
                        Busy = False
                        GoTo CloseFunction
                    End If
                End If
            Else
                ReturnGPRS_Description = "ERROR"
                Busy = False
                GoTo CloseFunction
            End If

            If CInt(FW_Version) >= CnstIntFwNewVersion Then

                cnstStr = cmdCGP(CommType, "", "")


                'If valid format
                If Mid(cnstStr, 1, 4) = "CGP" & "," Then

                    ' Everything after "CGP," is kept; the positions below are 1-based within this
                    ' text.
                    TransactionID = Mid(cnstStr, 5)

                    ' Only "1" counts as P2P; any other first character gives NONE.
                    If Mid(TransactionID, 1, 1) = "1" Then
                        GPRSMode = "P2P"
                    Else
                        GPRSMode = "NONE"
                    End If

                    ' 3FFF in positions 3 to 6 switches off the time schedule. Otherwise positions
                    ' 16 and 17 decide between weekly, daily and monthly.
                    If Mid(TransactionID, 3, 4) = "3FFF" Then
                        SyncTime = "00.00"

                        'No scheduling by time
                        boolSchedulingByTime = False
                        CommReadings = "0"
                        boolSchedulingByRadio = False
                    Else
                        boolSchedulingByTime = True

                        'If no bit reserved, check if the device is set for sincrionizing on weekly action
                        If CInt(Mid(TransactionID, 16, 1)) = 0 And CInt(Mid(TransactionID, 17, 1)) >= 0 And CInt(Mid(TransactionID, 17, 1)) < 7 Then

                            ' As in the relay reply, this digit indexes arrWeekDays directly, so
                            ' 0 gives "SU".
                            Day = CStr(CInt(Mid(TransactionID, 17, 1)))
                            ' Day keeps the index 0 to 6 as text, and arrWeekDays converts it when
                            ' the line is built.
                            boolSchedulingByTime_Weekly = True


                            'If no bit reserved, check if the device is set for sincrionizing on daily action
                        ElseIf CInt(Mid(TransactionID, 16, 1)) = 0 And CInt(Mid(TransactionID, 17, 1)) = 7 Then

                            Dim ConvertTime As String = ""
                            ConvertTime = CStr(CInt("&H" & Mid(TransactionID, 3, 4)))

                            ' Positions 3 to 6 are a minute count, for example "005A" is 90
                            ' minutes, which becomes "01" and "30" and so "01.30 HH.NN".
                            TimeInterval = Right("00" & CStr(CInt(ConvertTime) \ 60), 2) & "." & Right("00" & CStr(CInt(ConvertTime) Mod 60), 2) & " HH.NN"

                            boolSchedulingByTime_Daily = True


                            'If no bit reserved, check if the device is set for sincrionizing on monthly action
                        ElseIf CInt(Mid(TransactionID, 16, 1)) = 8 And CInt(Mid(TransactionID, 17, 1)) > 0 And CInt(Mid(TransactionID, 17, 1)) < 4 Then

                            ' A digit of 1 to 3 becomes arrMonthDay index 0 to 2.
                            DayNumber = CStr(CInt(Mid(TransactionID, 17, 1)) - 1)
                            boolSchedulingByTime_Monthly = True

                        Else
                            ' Any other combination of positions 16 and 17, such as a monthly
                            ' digit of 0 or 4, stops with ERROR.
                            ReturnGPRS_Description = "ERROR"
                            Busy = False
                            GoTo CloseFunction
                        End If

                    End If

                    ' Runs for every valid reply, including after the 3FFF case, so the "00.00"
                    ' set there is replaced by positions 7–8 and 10–11; position 9 is skipped.
                    SyncTime = Mid(TransactionID, 7, 2) & "." & Mid(TransactionID, 10, 2)

                    ' Both 0000 and FFFF mean there is no schedule based on reading count.
                    If Mid(TransactionID, 12, 4) = "0000" Then

                        CommReadings = "0"
                        boolSchedulingByRadio = False

                    ElseIf Mid(TransactionID, 12, 4) = "FFFF" Then

                        CommReadings = "0"
                        boolSchedulingByRadio = False

                    Else
                        'Convert to decimal from HEX
                        CommReadings = CStr(CInt("&H" & Mid(TransactionID, 12, 4)))
                        boolSchedulingByRadio = True

                    End If

                    ' The P2P line has seven comma-separated fields: mode, readings flag, count,
                    ' time flag, period, interval, and an empty last field.
                    If GPRSMode = "P2P" Then
                        'Scheduling readings:
                        ReturnGPRS_Description = "P2P" & ","

                        If boolSchedulingByRadio Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS ON" & "," & CommReadings & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS OFF" & "," & "0" & ","
                        End If

                        'Scheduling time:
                        If boolSchedulingByTime Then
                            ' The P2P time part is always labelled DAILY and uses TimeInterval,
                            ' which only the daily branch fills in.
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME ON" & ",DAILY," & TimeInterval & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME OFF" & ",,,"
                        End If

                    ElseIf GPRSMode = "FTP" Then
                        'Scheduling readings:
                        ReturnGPRS_Description = "FTP" & ","

                        If boolSchedulingByRadio Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS ON" & "," & CommReadings & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS OFF" & "," & "0" & ","
                        End If

                        'Scheduling time:
                        If boolSchedulingByTime Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME ON" & ","

                            If boolSchedulingByTime_Weekly Then
                                ' The weekday and month-day indexes are stored as text and
                                ' converted back with CInt here.
                                ReturnGPRS_Description = ReturnGPRS_Description & "WEEKLY" & "," & arrWeekDays(CInt(Day)) & "," & SyncTime
                            ElseIf boolSchedulingByTime_Monthly Then
                                ReturnGPRS_Description = ReturnGPRS_Description & "MONTHLY" & "," & arrMonthDay(CInt(DayNumber)) & "," & SyncTime
                            Else
                                ReturnGPRS_Description = ReturnGPRS_Description & "DAILY" & "," & TimeInterval & "," & SyncTime
                            End If
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME OFF" & ",,,,"
                        End If

                    Else
                        ' Six commas give seven fields, the same count as the P2P lines.
                        ReturnGPRS_Description = "NO GPRS" & ",,,,,,"
                    End If


                Else
                    ' A reply that does not start with "CGP," gives ERROR.
                    ReturnGPRS_Description = "ERROR"

                End If


            Else
                'OLD VERSION

                cnstStr = cmdGD("D", Right(cnstGPRSVisibility, 6), "000001", CommType, "", "")

                ' Each cmdGD reply must start with "GD,". For these "D" reads the three characters
                ' that follow are a decimal code.
                If Mid(cnstStr, 1, 3) = "GD" & "," Then

                    ' Mode codes: 001 means none, 016 and 017 mean P2P, 002 and 003 mean FTP.
                    TransactionID = Mid(cnstStr, 4, 3)

                    'If no protocol set
                    If TransactionID = "001" Then
                        GPRSMode = "NONE"
                    Else
                        If TransactionID = "016" Then
                            GPRSMode = "P2P"
                        ElseIf TransactionID = "017" Then
                            GPRSMode = "P2P"
                        ElseIf TransactionID = "002" Then
                            GPRSMode = "FTP"
                        ElseIf TransactionID = "003" Then
                            GPRSMode = "FTP"
                        Else
                            GPRSMode = "NONE"
                            ' An unknown code skips all remaining reads, and IgnoreBlock then
                            ' produces "NO GPRS,,,,,,".
                            GoTo IgnoreBlock
                        End If

                        cnstStr = cmdGD("D", Right(cnstGPRSPeriod, 6), "000001", CommType, "", "")

                        If Mid(cnstStr, 1, 3) = "GD" & "," Then

                            TransactionID = Mid(cnstStr, 4, 3)

                            'convert into decimal
                            cnstCstReading = CInt(TransactionID)

                            cnstStr = cmdGD("D", Right(cnstGPRSMonthDay, 6), "000001", CommType, "", "")

                            If Mid(cnstStr, 1, 3) = "GD" & "," Then

                                TransactionID = Mid(cnstStr, 4, 3)

                                'convert into decimal
                                cnstCstReading2 = CInt(TransactionID)

                                ' A period of 255 hands the choice to the month-day code: 7 means
                                ' off, 0 to 6 means a weekday, and 128 to 130 means a monthly day.
                                If cnstCstReading = 255 Then
                                    If cnstCstReading2 = 7 Then
                                        boolSchedulingByTime = False
                                    Else
                                        boolSchedulingByTime = True
                                        If cnstCstReading2 >= 0 And cnstCstReading2 < 7 Then
                                            Day = CStr(cnstCstReading2)
                                            boolSchedulingByTime_Weekly = True
                                        ElseIf cnstCstReading2 >= 128 And cnstCstReading2 <= 130 Then
                                            DayNumber = CStr(cnstCstReading2 - 128)
                                            boolSchedulingByTime_Monthly = True
                                        Else
                                            ReturnGPRS_Description = "ERROR"
                                        End If
                                    End If
                                ElseIf cnstCstReading > 0 And cnstCstReading <= 19 Then
                                    boolSchedulingByTime = True
                                    ' Worked example: period 4 stores "3", and arrTimeIntervals(3)
                                    ' is "00.20 HH.NN".
                                    TimeInterval = CStr(cnstCstReading - 1)
                                    boolSchedulingByTime_Daily = True
                                Else
                                    ReturnGPRS_Description = "ERROR"
                                End If


                            Else
                                ReturnGPRS_Description = "ERROR"
                                Busy = False
                                GoTo CloseFunction
                            End If


                            ' The "H" read with "000002" returns four characters. The first two
                            ' are hours and the last two minutes, each read as decimal and
                            ' re-padded, so "0930" gives "09.30".
                            cnstStr = cmdGD("H", Right(cnstGPRSSyncTimeHH, 6), "000002", CommType, "", "")

                            If Mid(cnstStr, 1, 3) = "GD" & "," Then

                                'GET sync HH
                                TransactionID = Mid(cnstStr, 4, 4)

                                ' FFFF means no sync time is set.
                                If TransactionID = "FFFF" Then
                                    SyncTime = "00.00"
                                Else
                                    SyncTime = Right("00" & CStr(CInt(Mid(TransactionID, 1, 2))), 2) & "." & Right("00" & CStr(CInt(Mid(TransactionID, 3, 2))), 2)
                                End If

                            Else
                                ReturnGPRS_Description = "ERROR"
                                Busy = False
                                GoTo CloseFunction
                            End If

                            ' The reading count comes back as four hex digits.
                            cnstStr = cmdGD("H", Right(cnstGPRSNumLettH, 6), "000002", CommType, "", "")

                            If Mid(cnstStr, 1, 3) = "GD" & "," Then

                                TransactionID = Mid(cnstStr, 4, 4)

                                'Convert to decimal from HEX
                                If TransactionID = "FFFF" Then
                                    CommReadings = "0"
                                    boolSchedulingByRadio = False
                                Else
                                    ' Hex text becomes decimal, for example "0064" gives "100".
                                    CommReadings = CStr(CLng("&H" & TransactionID))
                                    boolSchedulingByRadio = True
                                End If

                            Else
                                ReturnGPRS_Description = "ERROR"
                                Busy = False
                                GoTo CloseFunction
                            End If

                        Else
                            ReturnGPRS_Description = "ERROR"
                            Busy = False
                            GoTo CloseFunction
                        End If
                    End If

' Reached after all the reads, or directly for an unknown mode code, in which case GPRSMode is
' NONE.
IgnoreBlock:

                    If GPRSMode = "P2P" Then
                        'Scheduling readings:
                        ReturnGPRS_Description = "P2P" & ","

                        If boolSchedulingByRadio Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS ON" & "," & CommReadings & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS OFF" & "," & "0" & ","
                        End If

                        'Scheduling time:
                        If boolSchedulingByTime Then
                            ' The TimeInterval text is converted implicitly to an array index
                            ' here.
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME ON" & ",DAILY," & arrTimeIntervals(TimeInterval) & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME OFF" & ",,,"
                        End If
                    ElseIf GPRSMode = "FTP" Then
                        'Scheduling readings:
                        ReturnGPRS_Description = "FTP" & ","

                        If boolSchedulingByRadio Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS ON" & "," & CommReadings & ","
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY READINGS OFF" & "," & "0" & ","
                        End If

                        'Scheduling time:
                        If boolSchedulingByTime Then
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME ON" & ","

                            If boolSchedulingByTime_Weekly Then
                                ReturnGPRS_Description = ReturnGPRS_Description & "WEEKLY" & "," & arrWeekDays(CInt(Day)) & "," & SyncTime
                            ElseIf boolSchedulingByTime_Monthly Then
                                ReturnGPRS_Description = ReturnGPRS_Description & "MONTHLY" & "," & arrMonthDay(CInt(DayNumber)) & "," & SyncTime
                            Else
                                ' A daily FTP schedule shows the interval text and the sync time
                                ' together.
                                ReturnGPRS_Description = ReturnGPRS_Description & "DAILY" & "," & arrTimeIntervals(TimeInterval) & "," & SyncTime
                            End If
                        Else
                            ReturnGPRS_Description = ReturnGPRS_Description & "SCHEDULE BY TIME OFF" & ",,,,"
                        End If

                    Else
                        ReturnGPRS_Description = "NO GPRS" & ",,,,,,"
                    End If

                Else
                    ReturnGPRS_Description = "ERROR"
                End If

            End If

            ' A normal finish clears Busy; the result is returned at CloseFunction.
            Busy = False

        Catch ex As Exception
            ' Any exception, such as CInt failing on a malformed reply field, resets Busy and
            ' returns ERROR. The message box appears only when boolShowError is set.
            Busy = False
            ReturnGPRS_Description = "ERROR"
            If Me.boolShowError Then
                MsgBox(ex.Message)
            End If

        End Try

CloseFunction:
        ' Shared exit for normal completion, early ERROR exits and calls turned away by Busy.
        Return ReturnGPRS_Description

    End Function

End Class
