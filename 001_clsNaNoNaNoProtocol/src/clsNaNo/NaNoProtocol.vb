' Wraps low-level device commands (clock read and write, type query, position download, reading
' count) as private string or Boolean functions on the partial NaNoProtocol class. Each function
' checks and sets the shared Busy flag, picks a path by CommType, calls one cmd* routine and turns
' its raw text reply into a result string. Over "TCPIP" the caller's destination and source are
' passed on, and on any other transport empty strings are sent instead. Failures come back as
' "ERROR" or an empty string, and exceptions are swallowed after an optional MsgBox governed by
' boolShowError.
Imports clsNaNo.NaNoProtocol
#Region "Imports"

Imports System.Math

#End Region

Namespace Global.clsNaNo
Namespace NaNoProtocol
Partial Public Class NaNoProtocol
#Region "Variables and constants"


#End Region 'Variables and constants



#Region "NaNo commands based on strings tokenized"
#Region "Private functions"
    ''' <summary>
    ''' Reads the device clock with cmdORG and returns "dd,MM,yyyy,HH,mm,ss,zone,flag". Example:
    ''' reply "ORG,5,3,24,9,7,2,x,n" gives "05,03,2024,09,07,02," plus matrFuso(n) plus ",OK". Token
    ''' 7 is never read.
    ''' </summary>
    Private Function privGetClock(Optional ByVal DeviceDestination As String = "",
                                  Optional ByVal DeviceSource As String = "") As String
        Dim boolIsValid As Boolean
        Dim strResp As String = ""
        Dim strData As String = ""
        Dim strOra As String = ""
        Dim strFuso As String = ""
        Dim StrValid As String = ""
        Dim tokens() As String

        ' The result stays empty when the call is refused because Busy is set, or when an
        ' exception is caught.
        privGetClock = ""

        Try

            ' Busy guards the shared link, so a second call made while one is in progress returns
            ' at once without sending anything.
            If Busy = True Then Exit Function
            Busy = True

            'COMMAND EXECUTION
            If CommType = "TCPIP" Then
                'LOW LEVEL command execution
                strResp = cmdORG(CommType, DeviceDestination, DeviceSource)
                If Mid(strResp, 1, 3) = "ORG" Then
                    tokens = Split(strResp, ",")
                    ' Each field is padded to two digits and the year gets "20" in front, so a
                    ' one-digit token such as "5" becomes "05".
                    strData = Right("00" & tokens(1), 2) & "/" & Right("00" & tokens(2), 2) & "/20" & Right("00" & tokens(3), 2)
                    strOra = Right("00" & tokens(4), 2) & ":" & Right("00" & tokens(5), 2) & ":" & Right("00" & tokens(6), 2)
                    ' Token 8 is used as an index into matrFuso to get the zone text that goes
                    ' into the result.
                    strFuso = matrFuso(tokens(8))
                    ' The padded fields are checked as a real calendar date and time. For example
                    ' 31/02 fails, and the reply is still returned but with "!!" as its last field
                    ' instead of "OK".
                    If Not DateTime.TryParseExact(strData & " " & strOra, "dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                        boolIsValid = False
                        StrValid = "!!"
                    Else
                        boolIsValid = True
                        StrValid = "OK"
                    End If
                    ' Separators are turned into commas so that date, time, zone and flag make one
                    ' flat comma list.
                    strData = Replace(strData, "/", ",")
                    strOra = Replace(strOra, ":", ",")
                    privGetClock = strData & "," & strOra & "," & strFuso & "," & StrValid
                Else
                    privGetClock = "ERROR"
                End If
            Else
                'LOW LEVEL command execution
                strResp = cmdORG(CommType, "", "")
                ' The non-TCPIP branch repeats the same parsing. Only the destination and source
                ' sent to cmdORG differ, and here they are forced to empty strings.
                If Mid(strResp, 1, 3) = "ORG" Then
                    tokens = Split(strResp, ",")
                    strData = Right("00" & tokens(1), 2) & "/" & Right("00" & tokens(2), 2) & "/20" & Right("00" & tokens(3), 2)
                    strOra = Right("00" & tokens(4), 2) & ":" & Right("00" & tokens(5), 2) & ":" & Right("00" & tokens(6), 2)
                    strFuso = matrFuso(tokens(8))
                    If Not DateTime.TryParseExact(strData & " " & strOra, "dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                        boolIsValid = False
                        StrValid = "!!"
                    Else
                        boolIsValid = True
                        StrValid = "OK"
                    End If
                    strData = Replace(strData, "/", ",")
                    strOra = Replace(strOra, ":", ",")
                    privGetClock = strData & "," & strOra & "," & strFuso & "," & StrValid
                Else
                    privGetClock = "ERROR"
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the device clock through cmdORGW and returns True only when the reply starts with
    ''' "ORGWOK". A refused call (Busy) or an exception returns False.
    ''' </summary>
    Private Function privSetClock(ByVal DD As Integer,
                                  ByVal MM As Integer,
                                  ByVal YY As Integer,
                                  ByVal HH As Integer,
                                  ByVal NN As Integer,
                                  ByVal SS As Integer,
                                  ByVal WW As Integer,
                                  ByVal FF As String,
                                  Optional ByVal DeviceDestination As String = "",
                                  Optional ByVal DeviceSource As String = "") As Boolean
        Dim intFuso As Integer
        Dim strResp As String = ""

        ' False is the default, so every path that does not see the confirming reply reports
        ' failure.
        privSetClock = False

        Try

            If Busy = True Then Exit Function
            Busy = True

            'COMMAND EXECUTION
            If CommType = "TCPIP" Then
                'LOW LEVEL command execution
                For i As Integer = 0 To UBound(matrFuso)
                    ' FF is matched against the matrFuso table to get its index, and the last
                    ' match wins. If nothing matches, intFuso stays 0, so index 0 is sent.
                    If matrFuso(i) = FF Then intFuso = i
                Next

                ' The matched index is sent in place of the text in FF, so the device gets a
                ' position in matrFuso.
                strResp = cmdORGW(DD, MM, YY, HH, NN, SS, WW, intFuso, CommType, DeviceDestination, DeviceSource)
                If Mid(strResp, 1, 6) = "ORGWOK" Then privSetClock = True
            Else
                For i As Integer = 0 To UBound(matrFuso)
                    If matrFuso(i) = FF Then intFuso = i
                Next

                strResp = cmdORGW(DD, MM, YY, HH, NN, SS, WW, intFuso, CommType, "", "")
                If Mid(strResp, 1, 6) = "ORGWOK" Then privSetClock = True
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' GETNAMETYPE
    ''' </summary>
    Private Function privGetNaNoType(Optional ByVal DeviceDestination As String = "",
                                     Optional ByVal DeviceSource As String = "") As String
        Dim strResp As String = ""

        ' Three kinds of result are possible: an empty string when the call is refused or the
        ' serial number has no known prefix, "ERROR" on a bad TCPIP reply, or the type text.
        privGetNaNoType = ""
        Try

            If Busy = True Then Exit Function
            If CommType = "TCPIP" Then
                'NOT AVAILABLE COMMAND EXECUTION APPLICABLE
            Else
                ' On serial links no command is sent. The type is the first two letters of
                ' privDeviceSN in upper case, "NN" or "NG", and any other prefix gives "". Busy is
                ' never set on this path.
                If Mid(privDeviceSN.ToUpper, 1, 2) <> "NN" And Mid(privDeviceSN.ToUpper, 1, 2) <> "NG" Then
                    privGetNaNoType = ""
                    Exit Function
                Else
                    privGetNaNoType = Mid(privDeviceSN.ToUpper, 1, 2)
                    Exit Function
                End If
            End If

            ' Only the TCPIP branch reaches this point, because the serial branch above always
            ' exits.
            Busy = True

            'COMMAND EXECUTION
            If CommType = "TCPIP" Then
                'LOW LEVEL command execution
                strResp = cmdSET_WT(CommType, DeviceDestination, DeviceSource)
                If Mid(strResp, 1, 6) = "SET_WT" Then
                    ' The type is the reply text from character 8 onward, skipping "SET_WT" and
                    ' one separator, so "SET_WT,NG" gives "NG". Only this TCPIP path stores it in
                    ' privDeviceType.
                    privGetNaNoType = Mid(strResp, 8)
                    privDeviceType = privGetNaNoType
                Else
                    privGetNaNoType = "ERROR"
                End If
            Else
                'LOW LEVEL command execution
                strResp = cmdSET_WT(CommType, "", "")
                If Mid(strResp, 1, 6) = "SET_WT" Then
                    privGetNaNoType = Mid(strResp, 8)
                Else
                    privGetNaNoType = "ERROR"
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the last NumToFind stored positions with cmdDRZ and decodes each entry of
    ''' matrPosGPS into "latitude,longitude,time;". The hex layout to decode is chosen by comparing
    ''' the firmware number with CnstIntFwNewVersion.
    ''' </summary>
    Private Function privGetLastGPSPositions(ByVal NumToFind As Integer,
                                             Optional ByVal DeviceDestination As String = "",
                                             Optional ByVal DeviceSource As String = "") As String
        Dim strDrz As String = ""
        Dim sDatiLastGpsLatitude As String = ""
        Dim sDatiLastGpsLongitude As String = ""
        Dim DatiLastGps As String = "" 'Dati ultima posizione del tag XG
        Dim DatiTime As Long = 0
        Dim I, K As Integer

        'POSIZIONE
        Dim sGpsByte As String = ""
        Dim sGpsYear As String = ""
        Dim iGpsMonth As String = ""
        Dim iGpsDay As String = ""
        Dim iGpsHour As String = ""
        Dim sGpsMinute As String = ""
        Dim strFW As String = ""
        Dim boolDati As Boolean = False
        Dim BUFTipo As String = ""

        privGetLastGPSPositions = ""

        Try
            ' NumToFind must be between 1 and 100, and any other value returns "ERROR" before the
            ' link is touched.
            If NumToFind >= 1 And NumToFind <= 100 Then
                Application.DoEvents()
            Else
                privGetLastGPSPositions = "ERROR"
                Exit Function
            End If

            If Busy = True Then Exit Function
            ' Busy is left clear here because privGetNaNoType, called next, returns an empty
            ' string at once if Busy is set.
            Busy = False

            If CommType = "TCPIP" Then
                If NumToFind <> 1 Then
                    privGetLastGPSPositions = "NOT AVAILABLE" : Exit Function
                Else
                    BUFTipo = privGetNaNoType(DeviceDestination, DeviceSource)
                End If
            Else
                'NOT AVAILABLE RELATED TO A SERIAL COMMAND EXECTUTION
                BUFTipo = privGetNaNoType("", "")
            End If

            'check whether tag is valid
            If BUFTipo = "ERROR" Then privGetLastGPSPositions = "ERROR" : Busy = False : Exit Function

            If CommType = "TCPIP" Then
                ' Over TCPIP, the newest firmware format is assumed, so the CnstIntFwNewVersion test
                ' below always takes the newer format.
                strFW = CnstIntFwNewVersion
            Else
                Busy = True
                ' When privDeviceFw is already known it is given the same " ->" ending as a cmdVER
                ' reply, so one parsing routine serves both.
                If privDeviceFw = "" Then
                    strFW = cmdVER(CommType, True, "", "")
                Else
                    strFW = privDeviceFw & " ->"
                End If

                If strFW <> "" Then
                    Dim Pos1, Pos2, Pos3 As Integer
                    ' The firmware number is the text between the second "." and " ->" with any
                    ' dots removed. Example: "1.2.34 ->" gives Pos1=2, Pos2=4, Pos3=7 and
                    ' strFW="34". A string without a second dot ends the call with an empty
                    ' result.
                    Pos1 = InStr(strFW, ".") : If Pos1 > 0 Then
                        Pos2 = InStr(Pos1 + 1, strFW, ".") : If Pos2 > 0 Then
                            Pos3 = InStr(Pos2 + 1, strFW, " ->") : strFW = Mid(strFW, Pos2 + 1, Pos3 - Pos2 - 1)
                            strFW = Replace(strFW, ".", "")
                        Else
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    Busy = False
                    Exit Function
                End If
            End If

            Busy = True

            If CommType = "TCPIP" Then
                strDrz = cmdDRZ(NumToFind, False, CommType, DeviceDestination, DeviceSource)
            Else
                strDrz = cmdDRZ(NumToFind, False, CommType, "", "")
            End If

            ' Only a reply starting with "DRZDWNOK" leads to decoding. Any other reply gives
            ' "ERROR".
            If Mid(strDrz, 1, 8) = "DRZDWNOK" Then
                ' A single empty element in matrPosGPS means there are no positions, so the result
                ' stays "".
                If UBound(matrPosGPS) = 0 And matrPosGPS(0) = "" Then
                    Busy = False
                    Exit Function
                End If

                For I = LBound(matrPosGPS) To UBound(matrPosGPS)
                    Application.DoEvents()
                    ' Every TAGSIZE entries, starting with entry 0, Busy is lowered while
                    ' TimerCOMIsOpenWT_Tick runs and is set again before decoding goes on.
                    If I Mod TAGSIZE = 0 Then
                        Busy = False
                        TimerCOMIsOpenWT_Tick(Nothing, Nothing)
                        Busy = True
                        Application.DoEvents()
                    End If

                    ' The last character of each entry is dropped before any field is read. This
                    ' also changes the array in place.
                    matrPosGPS(I) = Mid(matrPosGPS(I), 1, Len(matrPosGPS(I)) - 1)
                    If CInt(strFW) >= CnstIntFwNewVersion Then
                        If InStr(BUFTipo, "G") > 0 Then
                            ' In the newer layout, an entry whose 21st character is "B" or "F" is
                            ' skipped and adds nothing to the result.
                            If Mid(matrPosGPS(I), 21, 1) = "B" Or Mid(matrPosGPS(I), 21, 1) = "F" Then Continue For
                            Try
                                ' Latitude is 8 hex digits in millionths of a degree, offset by
                                ' 90. Example: "05F5E100" = 100000000, which gives 100 - 90 = 10.
                                ' Longitude uses an offset of 180, so "0ABA9500" gives 0.
                                sDatiLastGpsLatitude = formattavirgolaepunto(Round(CDbl("&H" & Mid(matrPosGPS(I), 1, 8)) / 1000000 - 90, 6))
                                sDatiLastGpsLongitude = formattavirgolaepunto(Round(CDbl("&H" & Mid(matrPosGPS(I), 9, 8)) / 1000000 - 180, 6))
                                ' Characters 17 to 24 hold a count of seconds. It is scaled to 100
                                ' ns ticks and shifted by a fixed offset so that
                                ' DateTime.FromFileTime can turn it into a local time. Any entry
                                ' that fails to parse is skipped.
                                DatiTime = 10000000 * CLng("&H" & Mid(matrPosGPS(I), 17, 8)) + 116444736000000000
                                DatiLastGps = formattadataora(DateTime.FromFileTime(DatiTime))
                            Catch exx As Exception
                                Continue For 'ignora l'acquisizione
                            End Try
                        End If
                    Else
                        If InStr(BUFTipo, "G") > 0 Then
                            ' In the older layout the skip marker is the first character of the
                            ' entry, not the 21st.
                            If Mid(matrPosGPS(I), 1, 1) = "B" Or Mid(matrPosGPS(I), 1, 1) = "F" Then Continue For
                            ' Older firmware packs the fields into bits. The latitude is 28 bits:
                            ' byte 1 << 20, byte 2 << 12, byte 3 << 4, and the high nibble of byte
                            ' 4.
                            For K = 0 To 6 Step 2
                                If K = 0 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 1 + K, 2))
                                    sDatiLastGpsLatitude = CLng(sGpsByte) << 20
                                ElseIf K = 2 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 1 + K, 2))
                                    sDatiLastGpsLatitude = CLng(sDatiLastGpsLatitude) + (CLng(sGpsByte) << 12)
                                ElseIf K = 4 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 1 + K, 2))
                                    sDatiLastGpsLatitude = CLng(sDatiLastGpsLatitude) + (CLng(sGpsByte) << 4)
                                ElseIf K = 6 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 1 + K, 2))
                                    sDatiLastGpsLatitude = CLng(sDatiLastGpsLatitude) + (CLng(sGpsByte) >> 4)
                                    ' The low nibble of byte 4 becomes the top 4 bits of the
                                    ' 29-bit longitude value.
                                    sDatiLastGpsLongitude = (CLng(sGpsByte) And 15) << 25
                                    ' The finished 28-bit latitude is scaled like the newer
                                    ' format, in millionths of a degree minus 90.
                                    sDatiLastGpsLatitude = CDbl(sDatiLastGpsLatitude) / 1000000 - 90
                                End If
                            Next

                            For K = 0 To 6 Step 2
                                If K = 0 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 9 + K, 2))
                                    sDatiLastGpsLongitude = CLng(sDatiLastGpsLongitude) + (CLng(sGpsByte) << 17)
                                ElseIf K = 2 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 9 + K, 2))
                                    sDatiLastGpsLongitude = CLng(sDatiLastGpsLongitude) + (CLng(sGpsByte) << 9)
                                ElseIf K = 4 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 9 + K, 2))
                                    sDatiLastGpsLongitude = CLng(sDatiLastGpsLongitude) + (CLng(sGpsByte) << 1)
                                ElseIf K = 6 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 9 + K, 2))
                                    ' The top bit of byte 8 ends the longitude. Its low 7 bits are
                                    ' the year offset from 2000.
                                    sDatiLastGpsLongitude = CLng(sDatiLastGpsLongitude) + (CLng(sGpsByte) >> 7 And 1)
                                    ' Longitude is built from the low nibble of byte 4, bytes 5 to
                                    ' 7 and the top bit of byte 8, then scaled to degrees minus
                                    ' 180.
                                    sDatiLastGpsLongitude = CDbl(sDatiLastGpsLongitude) / 1000000 - 180
                                    ' The year offset is kept in the low 7 bits, so it can reach
                                    ' at most 127.
                                    sGpsYear = CLng(sGpsByte) And 127
                                End If
                            Next

                            'orario gps
                            For K = 0 To 4 Step 2
                                If K = 0 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 17 + K, 2))
                                    ' The time bytes pack month into 4 bits, day into 5, hour into
                                    ' 5 and minute into 6. Example: bytes 32, 8E, 70 give month 3,
                                    ' day 4+1=5, hour 35 And 31=3, minute 32+7=39.
                                    iGpsMonth = CLng(sGpsByte) >> 4 And 15
                                    iGpsDay = (CLng(sGpsByte) And 15) << 1
                                ElseIf K = 2 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 17 + K, 2))
                                    iGpsDay = CLng(iGpsDay) + (CLng(sGpsByte) >> 7)
                                    iGpsHour = CLng(sGpsByte) >> 2 And 31
                                    sGpsMinute = (CLng(sGpsByte) And 3) << 4
                                ElseIf K = 4 Then
                                    sGpsByte = CLng("&H" & Mid(matrPosGPS(I), 17 + K, 2))
                                    sGpsMinute = CLng(sGpsMinute) + (CLng(sGpsByte) >> 4 And 15)
                                End If
                            Next

                            'DATE TIME GPS
                            sDatiLastGpsLatitude = Replace(sDatiLastGpsLatitude, ",", ".")
                            ' The coordinates were turned into strings under the current culture,
                            ' so a decimal comma is changed to a point. Otherwise it would clash
                            ' with the comma between fields.
                            sDatiLastGpsLongitude = Replace(sDatiLastGpsLongitude, ",", ".")
                            ' If any time part did not come out numeric, the entry keeps its
                            ' coordinates and gets an empty time field.
                            If IsNumeric(sGpsYear) = False Or
                            IsNumeric(iGpsMonth) = False Or
                            IsNumeric(iGpsDay) = False Or
                            IsNumeric(iGpsHour) = False Or
                            IsNumeric(sGpsMinute) = False Then
                                DatiLastGps = ""
                            Else
                                ' This builds "yyyy-MM-dd HH:mm:00", with seconds always zero. A
                                ' combination that is not a real date, such as month 13, is
                                ' replaced by an empty time.
                                DatiLastGps = CStr(2000 + CLng(sGpsYear)) & "-" & Right("00" & iGpsMonth, 2) _
                                & "-" & Right("00" & iGpsDay, 2) & " " & Right("00" & iGpsHour, 2) _
                                & ":" & Right("00" & sGpsMinute, 2) & ":00"
                                If Not IsDate(DatiLastGps) Then
                                    DatiLastGps = ""
                                End If
                            End If
                        End If
                    End If

                    ' Each kept entry adds "latitude,longitude,time;", so the result ends with a
                    ' semicolon.
                    privGetLastGPSPositions = privGetLastGPSPositions & Trim(sDatiLastGpsLatitude) & "," & Trim(sDatiLastGpsLongitude) & "," & Trim(DatiLastGps) & ";"
                Next
            Else
                privGetLastGPSPositions = "ERROR"
            End If
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Asks for the readings count with cmdNLT. The result is an empty string when Busy is set or
    ''' an exception occurs, "ERROR" when the reply does not start with "NLT", and otherwise the
    ''' reply text.
    ''' </summary>
    Private Function privGetReadingsNo(Optional ByVal DeviceDestination As String = "",
                                                Optional ByVal DeviceSource As String = "") As String
        Dim strResp As String = ""

        privGetReadingsNo = ""

        Try

            If Busy = True Then Exit Function
            Busy = True

            'COMMAND EXECUTION
            If CommType = "TCPIP" Then
                'LOW LEVEL command execution
                strResp = cmdNLT(CommType, DeviceDestination, DeviceSource)
                If Mid(strResp, 1, 3) = "NLT" Then
                    ' The count is everything from character 5 onward, skipping "NLT" and one
                    ' separator. For example "NLT,42" gives "42", returned as text and not checked
                    ' as a number.
                    privGetReadingsNo = Mid(strResp, 5)
                Else
                    privGetReadingsNo = "ERROR"
                End If
            Else
                'LOW LEVEL command execution
                strResp = cmdNLT(CommType, "", "")
                If Mid(strResp, 1, 3) = "NLT" Then
                    privGetReadingsNo = Mid(strResp, 5)
                Else
                    privGetReadingsNo = "ERROR"
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function


#End Region 'Private functions

#End Region 'NaNo commands based on strings tokenized

End Class
End Namespace
End Namespace
