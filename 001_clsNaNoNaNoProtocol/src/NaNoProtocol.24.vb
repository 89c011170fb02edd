' Four device-settings helpers: one writes a block of text messages, two read and write the
' interface language, and one reads the daylight-saving (DST) schedule. Each builds a request,
' sends it through a cmd* method (cmdSCSW, cmdIDM, cmdIDMW, cmdCSL) and treats the reply as
' successful only when it starts with the expected prefix, converting between the device's numeric
' codes and readable strings. All four share the Busy flag as a reentrancy guard: a call made
' while Busy is set returns its failure value at once without touching the flag, otherwise the
' flag is set before sending and cleared on every later exit, including the exception handler.
' CommType decides whether the caller's DeviceDestination and DeviceSource reach the command: only
' "TCPIP" forwards them, every other transport sends empty strings. Exceptions are swallowed and
' shown in a message box only when boolShowError is set.
Option Strict Off
Option Explicit On

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol



#Region "Private Methods"

    


    ''' <summary>
    ''' Returns True only when the device answers with a reply starting "SCSWOK"; returns False when
    ''' Busy is already set, when the reply differs, or when an exception occurs.
    ''' </summary>
    Public Function privSetMessages2(ByVal strMessages As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim response As String = ""
        Dim commandstring As String = ""
        Dim strSubstring As String = ""

        Dim i As Integer

        Dim MessagesArray() As String = Nothing
        Dim retValue As Boolean = False

        Try

            ' Exits before setting Busy, so the call already in progress keeps ownership of the
            ' flag, and the result stays False.
            If Busy Then Exit Function

            Busy = True

            ' Messages are separated by ";"; each piece becomes one fixed-width field of the
            ' command.
            MessagesArray = Split(strMessages, ";", )

          
            ' Both branches build the same command; they differ only in whether the device
            ' addresses are passed to cmdSCSW.
            If CommType = "TCPIP" Then

                Dim blankstring As String
                blankstring = ""
                ' Eighteen tabs: used both to pad each field and as the trailing block.
                For i = 0 To 17
                    blankstring = blankstring + vbTab
                Next i

                commandstring = ""

                ' Grows the array to exactly 30 slots; slots with no supplied message concatenate
                ' as empty, so they become 18 tabs. Pieces past index 29 are never read.
                If UBound(MessagesArray) < 29 Then
                    ReDim Preserve MessagesArray(29)
                    For i = UBound(MessagesArray) + 1 To 29
                        MessagesArray(i) = ""
                    Next i
                End If
                ' Each message is padded with tabs and cut to 18 characters, so longer text is
                ' truncated. Example: "HELLO;WORLD" gives "HELLO"+13 tabs, "WORLD"+13 tabs, then
                ' 28 fields of 18 tabs, 540 characters in all.
                For i = 0 To 29
                    strSubstring = Left(MessagesArray(i) + blankstring, 18)
                    commandstring = commandstring + strSubstring
                Next i
                ' Appending one more block of 18 tabs brings the command to 558 characters.
                commandstring = commandstring + blankstring
               
                response = cmdSCSW(commandstring, CommType, DeviceDestination, DeviceSource)

                ' Only the first six characters are compared, so any text after "SCSWOK" is
                ' ignored.
                If Mid(response, 1, 6) = "SCSWOK" Then

                    retValue = True

                End If
                Busy = False

            Else

                ' Non-TCPIP transport: same 30 × 18 layout plus trailer, but cmdSCSW gets empty
                ' destination and source.
                Dim blankstring As String
                blankstring = ""
                For i = 0 To 17
                    blankstring = blankstring + vbTab
                Next i

                commandstring = ""

                If UBound(MessagesArray) < 29 Then
                    ReDim Preserve MessagesArray(29)
                    For i = UBound(MessagesArray) + 1 To 29
                        MessagesArray(i) = ""
                    Next i
                End If
                For i = 0 To 29
                    strSubstring = Left(MessagesArray(i) + blankstring, 18)
                    commandstring = commandstring + strSubstring
                Next i
                commandstring = commandstring + blankstring

                response = cmdSCSW(commandstring, CommType, "", "")

                If Mid(response, 1, 6) = "SCSWOK" Then

                    retValue = True

                End If
                Busy = False

            End If

        Catch ex As Exception
            ' Busy is cleared here too, so a failed send does not leave later calls locked out.
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' Returns "ENG", "FRA", "ESP", "LOCAL" or "ITA" decoded from the device reply, "ERROR" when
    ''' the reply lacks the "IDMOK" prefix, and "" when Busy is set or an exception occurs.
    ''' </summary>
    Private Function privGetLanguage(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim response As String = ""
        Dim language As String = ""

        Dim retValue As String = ""

        Try

            ' Returns "" rather than "ERROR", so callers can tell a busy refusal from a bad reply.
            If Busy Then Return retValue

            Busy = True

            If CommType = "TCPIP" Then

                response = cmdIDM(CommType, DeviceDestination, DeviceSource)

                If Mid(response, 1, 5) = "IDMOK" Then

                    ' The language code is the single character right after "IDMOK", e.g. "IDMOK3"
                    ' yields "3".
                    language = Mid(response, 6, 1)

                    If language = "1" Then
                        retValue = "ENG"
                    ElseIf language = "2" Then
                        retValue = "FRA"
                    ElseIf language = "3" Then
                        retValue = "ESP"
                    ElseIf language = "4" Then
                        retValue = "LOCAL"
                    Else
                        ' Any code other than 1–4, including "0" or a missing character, is
                        ' reported as "ITA".
                        retValue = "ITA"
                    End If

                Else

                    ' A reply without the prefix is reported as "ERROR" rather than an empty
                    ' string.
                    retValue = "ERROR"

                End If
            Else

                ' Same decoding as the TCPIP branch; only the device addresses are dropped.
                response = cmdIDM(CommType, "", "")
                If Mid(response, 1, 5) = "IDMOK" Then

                    language = Mid(response, 6, 1)

                    If language = "1" Then
                        retValue = "ENG"
                    ElseIf language = "2" Then
                        retValue = "FRA"
                    ElseIf language = "3" Then
                        retValue = "ESP"
                    ElseIf language = "4" Then
                        retValue = "LOCAL"
                    Else
                        retValue = "ITA"
                    End If

                Else

                    retValue = "ERROR"

                End If

            End If

            Busy = False

        Catch ex As Exception
            ' A failure before retValue is assigned returns "".
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' Inverse of privGetLanguage: maps the language name to a numeric code, sends it with cmdIDMW
    ''' and returns True only on an "IDMWOK" reply.
    ''' </summary>
    Private Function privSetLanguage(ByVal strLanguage As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        Dim response As String = ""
        Dim language As Integer
        Dim retValue As Boolean = False

        ' Unlike the other helpers, the Busy check sits inside each branch's Try, so a busy
        ' refusal returns False from either branch.
        If CommType = "TCPIP" Then

            Try

                If Busy Then Exit Function

                Busy = True

                ' Names are compared exactly and case-sensitively; any other name, such as "ITA"
                ' or "eng", sends code 0, which privGetLanguage reads back as "ITA".
                If strLanguage = "ENG" Then
                    language = 1
                ElseIf strLanguage = "FRA" Then
                    language = 2
                ElseIf strLanguage = "ESP" Then
                    language = 3
                ElseIf strLanguage = "LOCAL" Then
                    language = 4
                Else : language = 0
                End If

                ' The TCPIP branch forwards the caller's destination and source addresses.
                response = cmdIDMW(language, CommType, DeviceDestination, DeviceSource)
                If Mid(response, 1, 6) = "IDMWOK" Then retValue = True
                Busy = False
            Catch ex As Exception
                Busy = False
                If boolShowError Then MsgBox(ex.Message)
            End Try

        Else

            Try

                If Busy Then Exit Function

                Busy = True

                If strLanguage = "ENG" Then
                    language = 1
                ElseIf strLanguage = "FRA" Then
                    language = 2
                ElseIf strLanguage = "ESP" Then
                    language = 3
                ElseIf strLanguage = "LOCAL" Then
                    language = 4
                Else : language = 0
                End If

                ' Non-TCPIP: same code, empty addresses.
                response = cmdIDMW(language, CommType, "", "")
                If Mid(response, 1, 6) = "IDMWOK" Then retValue = True
                Busy = False
            Catch ex As Exception
                Busy = False
                If boolShowError Then MsgBox(ex.Message)
            End Try

        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Returns a ten-field comma-separated DST description ("ON" or "OFF", offset, then start day,
    ''' time, month and week, then stop day, time, month and week), "ERROR" when the reply lacks the
    ''' "CSL," prefix, or "" when Busy is set or parsing throws.
    ''' </summary>
    Private Function privGetDSTSettings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        Dim startmonth, stopmonth, startdayweek, stopdayweek, startmonthweek, stopmonthweek, startoffset As Integer
        Dim responseDST As String = ""
        Dim returnDST As String = ""
        Dim strStartOffset, startongiorno, startonora, startonmese, startonsettimana, stopongiorno, stoponora, stoponmese, stoponsettimana As String
        Dim strstartresponse As String = ""
        Dim strstopresponse As String = ""
        Dim retValue As String = ""

        Try

            ' Busy refusal returns "", distinct from "ERROR".
            If Busy Then Return retValue

            Busy = True

            If CommType = "TCPIP" Then

                responseDST = cmdCSL(CommType, DeviceDestination, DeviceSource)
                If Mid(responseDST, 1, 4) = "CSL," Then
                    returnDST = Mid(responseDST, 4, 3)
                    ' The start segment begins nine characters after the start of "ON time:", one
                    ' past the label, and its length is the reply length minus the position of the
                    ' first line break minus 3; later label searches run inside this segment.
                    strstartresponse = Mid(responseDST, InStr(1, responseDST, "ON time:") + 9, Len(responseDST) - InStr(1, responseDST, vbNewLine) - 3)
                    ' The stop segment runs from one character past "OFF time:" to the end of the
                    ' reply.
                    strstopresponse = Mid(responseDST, InStr(1, responseDST, "OFF time:") + 10)
                    ' Drops the segment's last two characters.
                    strstopresponse = Mid(strstopresponse, 1, Len(strstopresponse) - 2)
                    ' If the start segment contains "OFF", DST is reported as disabled with a
                    ' fixed placeholder that keeps the same ten-field layout.
                    If InStr(strstartresponse, "OFF") > 0 Then
                        retValue = "OFF,01.00,SU,00.00,01,01,SU,00.00,01,01"
                    Else
                        ' Reads two characters after "Offset:" and subtracts 1; the table then
                        ' gives 15 minutes per device unit. Example: "Offset:04" → 3 → "01.00"; a
                        ' device value of 1 gives 0 and falls to the "00.15" default.
                        startoffset = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Offset:") + 7, 2)) - 1
                        If startoffset = 1 Then
                            strStartOffset = "00.30"
                        ElseIf startoffset = 2 Then
                            strStartOffset = "00.45"
                        ElseIf startoffset = 3 Then
                            strStartOffset = "01.00"
                        ElseIf startoffset = 4 Then
                            strStartOffset = "01.15"
                        ElseIf startoffset = 5 Then
                            strStartOffset = "01.30"
                        ElseIf startoffset = 6 Then
                            strStartOffset = "01.45"
                        ElseIf startoffset = 7 Then
                            strStartOffset = "02.00"
                        ElseIf startoffset = 8 Then
                            strStartOffset = "02.15"
                        ElseIf startoffset = 9 Then
                            strStartOffset = "02.30"
                        ElseIf startoffset = 10 Then
                            strStartOffset = "02.45"
                        ElseIf startoffset = 11 Then
                            strStartOffset = "03.00"
                        Else
                            strStartOffset = "00.15"
                        End If
                        ' One digit after "Wday:": 1–6 map to MO–SA, anything else (such as 0 or
                        ' 7) to SU.
                        startdayweek = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Wday:") + 5, 1))
                        If startdayweek = 1 Then
                            startongiorno = "MO"
                        ElseIf startdayweek = 2 Then
                            startongiorno = "TU"
                        ElseIf startdayweek = 3 Then
                            startongiorno = "WE"
                        ElseIf startdayweek = 4 Then
                            startongiorno = "TH"
                        ElseIf startdayweek = 5 Then
                            startongiorno = "FR"
                        ElseIf startdayweek = 6 Then
                            startongiorno = "SA"
                        Else
                            startongiorno = "SU"
                        End If
                        ' The time must be the first five characters of the segment, e.g. "02:00"
                        ' becomes "02.00".
                        startonora = Mid(strstartresponse, 1, 5)
                        startonora = Replace(startonora, ":", ".")
                        ' Two characters after "Month:"; the −1/+1 round trip only re-pads, e.g.
                        ' "3," would fail CInt while "03" gives "03".
                        startmonth = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Month:") + 6, 2)) - 1
                        startonmese = Right("00" + CStr(startmonth + 1), 2)

                        ' One digit eight characters after the start of "of week", skipping one
                        ' separator; the device index is zero-based, so 0 → "01", 1 → "02", 2 →
                        ' "03", 3 → "04", 4 → "LAST WEEK".
                        startmonthweek = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "of week") + 8, 1))
                        If startmonthweek = 1 Then
                            startonsettimana = "02"
                        ElseIf startmonthweek = 2 Then
                            startonsettimana = "03"
                        ElseIf startmonthweek = 3 Then
                            startonsettimana = "04"
                        ElseIf startmonthweek = 4 Then
                            startonsettimana = "LAST WEEK"
                        Else
                            startonsettimana = "01"
                        End If

                        ' The stop fields are parsed with the same rules as the start fields, but
                        ' no offset is read from the stop segment; the single offset comes from
                        ' the start segment.
                        stopdayweek = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "Wday:") + 5, 1))
                        If stopdayweek = 1 Then
                            stopongiorno = "MO"
                        ElseIf stopdayweek = 2 Then
                            stopongiorno = "TU"
                        ElseIf stopdayweek = 3 Then
                            stopongiorno = "WE"
                        ElseIf stopdayweek = 4 Then
                            stopongiorno = "TH"
                        ElseIf stopdayweek = 5 Then
                            stopongiorno = "FR"
                        ElseIf stopdayweek = 6 Then
                            stopongiorno = "SA"
                        Else
                            stopongiorno = "SU"
                        End If

                        stoponora = Mid(strstopresponse, 1, 5)
                        stoponora = Replace(stoponora, ":", ".")

                        stopmonth = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "Month:") + 6, 2)) - 1
                        stoponmese = Right("00" + CStr(stopmonth + 1), 2)

                        stopmonthweek = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "of week") + 8, 1))
                        If stopmonthweek = 1 Then
                            stoponsettimana = "02"
                        ElseIf stopmonthweek = 2 Then
                            stoponsettimana = "03"
                        ElseIf stopmonthweek = 3 Then
                            stoponsettimana = "04"
                        ElseIf stopmonthweek = 4 Then
                            stoponsettimana = "LAST WEEK"
                        Else
                            stoponsettimana = "01"
                        End If

                        ' Field order: ON, offset, start day, start time, start month, start week,
                        ' stop day, stop time, stop month, stop week, matching the placeholder
                        ' used for OFF.
                        retValue = "ON," + strStartOffset + "," + startongiorno + "," + startonora + "," + startonmese + "," + startonsettimana + "," + _
                                            stopongiorno + "," + stoponora + "," + stoponmese + "," + stoponsettimana
                    End If
                Else
                    ' A reply without the "CSL," prefix yields "ERROR".
                    retValue = "ERROR"
                End If
            Else

                ' Non-TCPIP: identical parsing on a reply fetched without device addresses.
                responseDST = cmdCSL(CommType, "", "")
                If Mid(responseDST, 1, 4) = "CSL," Then
                    returnDST = Mid(responseDST, 4, 3)
                    strstartresponse = Mid(responseDST, InStr(1, responseDST, "ON time:") + 9, Len(responseDST) - InStr(1, responseDST, vbNewLine) - 3)
                    strstopresponse = Mid(responseDST, InStr(1, responseDST, "OFF time:") + 10)
                    strstopresponse = Mid(strstopresponse, 1, Len(strstopresponse) - 2)
                    If InStr(strstartresponse, "OFF") > 0 Then
                        retValue = "OFF,01.00,SU,00.00,01,01,SU,00.00,01,01"
                    Else
                        startoffset = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Offset:") + 7, 2)) - 1
                        If startoffset = 1 Then
                            strStartOffset = "00.30"
                        ElseIf startoffset = 2 Then
                            strStartOffset = "00.45"
                        ElseIf startoffset = 3 Then
                            strStartOffset = "01.00"
                        ElseIf startoffset = 4 Then
                            strStartOffset = "01.15"
                        ElseIf startoffset = 5 Then
                            strStartOffset = "01.30"
                        ElseIf startoffset = 6 Then
                            strStartOffset = "01.45"
                        ElseIf startoffset = 7 Then
                            strStartOffset = "02.00"
                        ElseIf startoffset = 8 Then
                            strStartOffset = "02.15"
                        ElseIf startoffset = 9 Then
                            strStartOffset = "02.30"
                        ElseIf startoffset = 10 Then
                            strStartOffset = "02.45"
                        ElseIf startoffset = 11 Then
                            strStartOffset = "03.00"
                        Else
                            strStartOffset = "00.15"
                        End If
                        startdayweek = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Wday:") + 5, 1))
                        If startdayweek = 1 Then
                            startongiorno = "MO"
                        ElseIf startdayweek = 2 Then
                            startongiorno = "TU"
                        ElseIf startdayweek = 3 Then
                            startongiorno = "WE"
                        ElseIf startdayweek = 4 Then
                            startongiorno = "TH"
                        ElseIf startdayweek = 5 Then
                            startongiorno = "FR"
                        ElseIf startdayweek = 6 Then
                            startongiorno = "SA"
                        Else
                            startongiorno = "SU"
                        End If
                        startonora = Mid(strstartresponse, 1, 5)
                        startonora = Replace(startonora, ":", ".")
                        startmonth = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "Month:") + 6, 2)) - 1
                        startonmese = Right("00" + CStr(startmonth + 1), 2)

                        startmonthweek = CInt(Mid(strstartresponse, InStr(1, strstartresponse, "of week") + 8, 1))
                        If startmonthweek = 1 Then
                            startonsettimana = "02"
                        ElseIf startmonthweek = 2 Then
                            startonsettimana = "03"
                        ElseIf startmonthweek = 3 Then
                            startonsettimana = "04"
                        ElseIf startmonthweek = 4 Then
                            startonsettimana = "LAST WEEK"
                        Else
                            startonsettimana = "01"
                        End If

                        stopdayweek = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "Wday:") + 5, 1))
                        If stopdayweek = 1 Then
                            stopongiorno = "MO"
                        ElseIf stopdayweek = 2 Then
                            stopongiorno = "TU"
                        ElseIf stopdayweek = 3 Then
                            stopongiorno = "WE"
                        ElseIf stopdayweek = 4 Then
                            stopongiorno = "TH"
                        ElseIf stopdayweek = 5 Then
                            stopongiorno = "FR"
                        ElseIf stopdayweek = 6 Then
                            stopongiorno = "SA"
                        Else
                            stopongiorno = "SU"
                        End If

                        stoponora = Mid(strstopresponse, 1, 5)
                        stoponora = Replace(stoponora, ":", ".")

                        stopmonth = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "Month:") + 6, 2)) - 1
                        stoponmese = Right("00" + CStr(stopmonth + 1), 2)

                        stopmonthweek = CInt(Mid(strstopresponse, InStr(1, strstopresponse, "of week") + 8, 1))
                        If stopmonthweek = 1 Then
                            stoponsettimana = "02"
                        ElseIf stopmonthweek = 2 Then
                            stoponsettimana = "03"
                        ElseIf stopmonthweek = 3 Then
                            stoponsettimana = "04"
                        ElseIf stopmonthweek = 4 Then
                            stoponsettimana = "LAST WEEK"
                        Else
                            stoponsettimana = "01"
                        End If

                        retValue = "ON," + strStartOffset + "," + startongiorno + "," + startonora + "," + startonmese + "," + startonsettimana + "," + _
                                            stopongiorno + "," + stoponora + "," + stoponmese + "," + stoponsettimana
                    End If

                Else
                    retValue = "ERROR"
                End If


            End If

            Busy = False

        Catch ex As Exception
            ' CInt throws when a label is missing or the characters after it are not numeric, so a
            ' malformed reply ends here and the method returns "".
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try

        ' Returns "" after a busy refusal or an exception, "ERROR" for an unrecognised reply,
        ' otherwise the formatted ON or OFF description.
        Return retValue

    End Function

#End Region



End Class
