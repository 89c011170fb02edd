' Validates one fixed-layout message from a client and turns its trailing tag records into
' semicolon-separated text. Header fields are checked one by one at fixed character positions, and
' the first mismatch returns "ERROR". A one-character checksum, looked up in strValidIraVal, must
' then match everything before it. The rest is cut into records of 24 characters, or 46 when the
' NI field is "G1", each with its own checksum, and parsing stops at the first record that fails
' while keeping the output already built. Option Strict Off is what lets the GPS decoding hold
' numbers in String variables and convert them implicitly.
Option Strict Off
Option Explicit On

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    ''' <summary>
    ''' Parses the readings received from the client
    ''' </summary>
    Private Function privGetP2PstrReadings(dataFromClient As String) As String
        Dim lngL As Integer
        Dim strCode As String = ""
        Dim strFecha As String
        Dim strFechaTag As String = ""
        Dim strSegundos As String
        Dim lngDayCounter As Long
        Dim lngJ As Long
        Dim lngI As Long
        Dim strLatitud As String = ""
        Dim intTAG_SIZE As Integer
        Dim strLongitud As String = ""
        Dim strHoras As String
        Dim strAnio As String
        Dim lngTAGConfigShift As Long
        Dim lngTAGConfig As Long
        Dim strHexSubstring As String = ""
        Dim strGPSAnio As String = ""
        Dim strMes As String = ""
        Dim strDia As String = ""
        Dim strGPSHora As String = ""
        Dim strGPSMinuto As String = ""
        Dim strEventType As String = ""
        Dim strHeader As String = ""
        Dim strTM As String = ""
        Dim strCC As String = ""
        Dim strPI As String = ""
        Dim strNI As String = ""
        Dim strRD As String = ""
        Dim strPHN As String = ""
        Dim strXX As String = ""
        Dim strTAGString As String = ""
        Dim strCelIpRd As String = ""
        Dim strDato2 As String = ""
        Dim strCodeDesc As String = ""
        Dim strToChange As String
        Dim strTAGTMDate As String
        Dim strHexVal As String
        Dim strMinutos As String
        Dim intValTest As Integer

        Try
            ' Characters 1-7 are kept whole as strHeader and repeated in every output record, but
            ' only the first two characters are checked here.
            strHeader = Mid(dataFromClient, 1, 7)
            If Mid(strHeader, 1, 2) <> "NN" And Mid(strHeader, 1, 2) <> "NG" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strTM = Mid(dataFromClient, 8, 5)
            If Mid(strTM, 1, 1) <> "F" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strCC = Mid(dataFromClient, 13, 4)
            If Mid(strCC, 1, 4) <> "*XX*" And Mid(strCC, 1, 4) <> "*AL*" And Mid(strCC, 1, 4) <> "*RD*" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strPI = Mid(dataFromClient, 17, 4)
            If Mid(strPI, 1, 1) <> "T" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            ' Default record length; it is raised to 46 only when the two-character NI field
            ' equals exactly "G1".
            intTAG_SIZE = 24
            strNI = Mid(dataFromClient, 21, 2)
            If Mid(strNI, 1, 1) <> "G" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        If strNI = "G1" Then
            intTAG_SIZE = 46
        End If
        Try
            strRD = Mid(dataFromClient, 23, 1)
            If strRD <> "0" And strRD <> "1" Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strPHN = Mid(dataFromClient, 24, 8)
            If Mid(strPHN, 1, 3) <> "MRD" Then
                Return "ERROR"
            End If
            ' Only the five characters after "MRD" are kept; strPHN is not used again in this
            ' method.
            strPHN = Mid(strPHN, 4)
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strXX = Mid(dataFromClient, 32, 12)
            If Mid(strXX, 1, 2) <> "OF" Then
                Return "ERROR"
            End If
            strXX = Mid(strXX, 3)
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            strTAGString = Mid(dataFromClient, 44, 52)
            strTAGString = Replace(strTAGString, "?", "")
            strTAGString = Replace(strTAGString, """", "")
            ' The PHN field runs from position 44 up to the first comma within 52 characters,
            ' after "?" and quote characters are stripped. If there is no comma, lngL is 0 and Mid
            ' gets a length of -1 and throws. The catch then keeps the text after its first three
            ' characters without the "PHN" check.
            lngL = InStr(strTAGString, ",")
            strTAGString = Mid(strTAGString, 1, lngL - 1)
            If Mid(strTAGString, 1, 3) <> "PHN" Then
                Return "ERROR"
            End If
            strTAGString = Mid(strTAGString, 4)
        Catch ex As Exception
            strTAGString = Mid(strTAGString, 4)
        End Try
        Try
            ' lngL becomes the position of the first "*" at or after 96, and the checksum and
            ' record data are located from it. If there is no "*", Mid(dataFromClient, lngL, 3) in
            ' the next block receives a start of 0 and throws, so the message ends as "ERROR".
            lngL = InStr(96, dataFromClient, "*")
            strCelIpRd = Mid(dataFromClient, 96, lngL - 96)
            If Mid(strCelIpRd, 1, 2) <> "IP" Then
                Return "ERROR"
            End If
            strCelIpRd = Mid(strCelIpRd, 3)
        Catch ex As Exception
            strCelIpRd = Mid(strCelIpRd, 3)
        End Try
        Try
            strDato2 = Mid(dataFromClient, lngL, 3)
            ' The checksum must appear as a three-character group of "*", one character, "*" right
            ' at lngL.
            If Not Mid(strDato2, 1, 1) = "*" Or Not Mid(strDato2, 3, 1) = "*" Then
                Return "ERROR"
            End If
            strDato2 = Mid(strDato2, 2, 1)
            strToChange = Mid(dataFromClient, 1, lngL - 1)
            intValTest = 0
            ' Checksum: add the character codes of everything before the first "*", take Mod 256,
            ' then Mod the length of strValidIraVal, plus one, as an index. For example, a sum of
            ' 1000 gives 232, and the character at position (232 Mod length) + 1 must equal the
            ' middle character.
            For lngDayCounter = 1 To Len(strToChange)
                intValTest = intValTest + Asc(Mid(strToChange, lngDayCounter, 1))
            Next lngDayCounter
            intValTest = intValTest Mod 256
            strToChange = Mid(strValidIraVal, (intValTest Mod Len(strValidIraVal)) + 1, 1)
            If strDato2 <> strToChange Then
                Return "ERROR"
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Try
            ' Everything after the "*c*" group, with CRLF pairs removed, is the record area split
            ' into fixed-size records below.
            strCode = Mid(dataFromClient, lngL + 3)
            strCode = Replace(strCode, vbCrLf, "")
        Catch ex As Exception
            System.Windows.Forms.Application.DoEvents()
        End Try
        strCodeDesc = ""
        ' A shorter final chunk is still read. It normally fails the checksum, which ends the
        ' loop.
        For lngDayCounter = 1 To Len(strCode) Step intTAG_SIZE
            Try
                strTAGTMDate = Mid(strCode, lngDayCounter, intTAG_SIZE)
            Catch ex As Exception
                Exit For
            End Try
            ' Each record must begin with ">". Any other character ends parsing, and all later
            ' records are dropped.
            If Mid(strCode, lngDayCounter, 1) <> ">" Then
                Exit For
            End If
            strTAGTMDate = Mid(strTAGTMDate, 2)
            intValTest = 0
            ' Same checksum as the header, computed over the record without ">" and without its
            ' last character, which must be the check character. For a 24-character record that is
            ' 22 summed characters and the 23rd as check.
            For lngJ = 1 To Len(strTAGTMDate) - 1
                intValTest = intValTest + Asc(Mid(strTAGTMDate, lngJ, 1))
            Next lngJ
            intValTest = intValTest Mod 256
            strToChange = Mid(strValidIraVal, intValTest Mod Len(strValidIraVal) + 1, 1)
            If Mid(strTAGTMDate, Len(strTAGTMDate), 1) <> strToChange Then
                Exit For
            End If
            Try
                ' Positions are relative to the record after ">" is removed: two-character day,
                ' hour, minute, second and year fields copied as text, unvalidated.
                strFecha = Mid(strTAGTMDate, 11, 2)
                strHoras = Mid(strTAGTMDate, 13, 2)
                strMinutos = Mid(strTAGTMDate, 15, 2)
                strSegundos = Mid(strTAGTMDate, 17, 2)
                strAnio = Mid(strTAGTMDate, 19, 2)
            Catch ex As Exception
                Exit For
            End Try
            Try
                ' The hex byte at position 21 carries two values. Its top five bits give
                ' lngTAGConfig (0-31) and its low two bits choose the record kind below. For
                ' example, "0B" (11) gives 11 And &HF8 = 8, shifted right by 3 = 1, and 11 And 3 =
                ' 3. The Hex/CLng round trip leaves the number unchanged.
                lngTAGConfig = CLng("&H" & Mid(strTAGTMDate, 21, 2)) And &HF8
                lngTAGConfigShift = lngTAGConfig
                lngTAGConfigShift = lngTAGConfigShift >> 3
                strHexVal = Hex(lngTAGConfigShift)
                lngTAGConfig = CLng("&H" & strHexVal)
            Catch ex As Exception
                Exit For
            End Try
            Try
                If strNI = "G1" Then
                    ' A "B" or "F" at position 23 marks a G1 record without a position. Clearing
                    ' strGPSAnio is what blanks the GPS date, because strMes, strDia, strGPSHora
                    ' and strGPSMinuto keep the previous record's values.
                    If Mid(strTAGTMDate, 23, 1) = "B" Or Mid(strTAGTMDate, 23, 1) = "F" Then
                        strGPSAnio = ""
                        strLatitud = ""
                        strLongitud = ""
                        strFechaTag = ""
                    Else
                        ' Latitude is packed across the four bytes at positions 23, 25, 27 and 29.
                        ' In VB, subtraction binds tighter than shifts, so << 32 - 12 is << 20.
                        ' The value is b0<<20 + b1<<12 + b2<<4 + the high nibble of b3, which is
                        ' scaled by 1,000,000 and offset by -90.
                        For lngI = 0 To 6 Step 2
                            If lngI = 0 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 23 + lngI, 2))
                                strLatitud = CLng(strHexSubstring) << 32 - 12
                            ElseIf lngI = 2 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 23 + lngI, 2))
                                strLatitud = CLng(strLatitud) + (CLng(strHexSubstring) << 32 - 20)
                            ElseIf lngI = 4 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 23 + lngI, 2))
                                strLatitud = CLng(strLatitud) + (CLng(strHexSubstring) << 4)
                            ElseIf lngI = 6 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 23 + lngI, 2))
                                strLatitud = CLng(strLatitud) + (CLng(strHexSubstring) >> 4)
                                strLongitud = (CLng(strHexSubstring) And &HF) << 25
                                strLatitud = ((strLatitud) / 1000000) - 90
                            End If
                        Next lngI
                        ' Longitude starts from the low nibble of b3 shifted by 25, adds b4<<17,
                        ' b5<<9, b6<<1 and the top bit of b7, and is then scaled by 1,000,000 and
                        ' offset by -180. The low seven bits of b7 are the GPS year within 2000.
                        For lngI = 0 To 6 Step 2
                            If lngI = 0 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 31 + lngI, 2))
                                strLongitud = CLng(strLongitud) + (CLng(strHexSubstring) << 17)
                            ElseIf lngI = 2 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 31 + lngI, 2))
                                strLongitud = CLng(strLongitud) + (CLng(strHexSubstring) << 9)
                            ElseIf lngI = 4 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 31 + lngI, 2))
                                strLongitud = CLng(strLongitud) + (CLng(strHexSubstring) << 1)
                            ElseIf lngI = 6 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 31 + lngI, 2))
                                strLongitud = CLng(strLongitud) + ((CLng(strHexSubstring) >> 7) And 1)
                                strLongitud = ((strLongitud) / 1000000) - 180
                                strGPSAnio = CLng(strHexSubstring) And &H7F
                            End If
                        Next lngI
                        ' Bytes at 39, 41 and 43 pack month (4 bits), day (5), hour (5) and minute
                        ' (6). For example, 3A 9D 50 gives month 3, day (10<<1)+1 = 21, hour
                        ' (157>>2) And 31 = 7 and minute ((157 And 3)<<4)+5 = 21.
                        For lngI = 0 To 4 Step 2
                            If lngI = 0 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 39 + lngI, 2))
                                strMes = (CLng(strHexSubstring) >> 4) And &HF
                                strDia = (CLng(strHexSubstring) And &HF) << 1
                            ElseIf lngI = 2 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 39 + lngI, 2))
                                strDia = CLng(strDia) + ((CLng(strHexSubstring) >> 7))
                                strGPSHora = (CLng(strHexSubstring) >> 2) And &H1F
                                strGPSMinuto = (CLng(strHexSubstring) And &H3) << 4
                            ElseIf lngI = 4 Then
                                strHexSubstring = CLng("&H" & Mid(strTAGTMDate, 39 + lngI, 2))
                                strGPSMinuto = CLng(strGPSMinuto) + ((CLng(strHexSubstring) >> 4) And &HF)
                            End If
                        Next lngI
                    End If
                    ' Division can yield a decimal comma under some cultures. The comma is
                    ' replaced so it does not collide with the comma separators in the output.
                    strLatitud = Replace(strLatitud, ",", ".")
                    strLongitud = Replace(strLongitud, ",", ".")
                    If Not IsNumeric(strGPSAnio) Or Not IsNumeric(strMes) Or Not IsNumeric(strDia) Or Not IsNumeric(strGPSHora) Or Not IsNumeric(strGPSMinuto) Then
                        strFechaTag = ""
                    Else
                        ' Fields are zero-padded to two digits, and the result is blanked if
                        ' IsDate rejects it, for example for month 0 or 15.
                        strFechaTag = (2000 + CLng(strGPSAnio)) & "-" & Right("00" & strMes, 2) & "-" & Right("00" & strDia, 2) & " " & Right("00" & strGPSHora, 2) & ":" & Right("00" & strGPSMinuto, 2) & ":00"
                        If Not IsDate(strFechaTag) Then
                            strFechaTag = ""
                        End If
                    End If
                Else
                    strLatitud = ""
                    strLongitud = ""
                    strFechaTag = ""
                End If
                ' The low two bits of the byte at 21 decide the kind: 1 is IN, 2 is OUT, 3 is an
                ' event named from lngTAGConfig, and 0 is CC. Every branch emits the same twelve
                ' comma-separated fields ending in ";".
                If CStr(CInt("&H" & Mid(strTAGTMDate, 21, 2)) And 3) = "1" Then
                    strCodeDesc = strCodeDesc & Mid(strTAGTMDate, 1, TAGSIZE) & "," & strFecha & "," & strHoras & "," & strMinutos & "," & strSegundos & "," & strAnio & ",IN," & (Right("00" & CStr(lngTAGConfig), 2)) & "," & strHeader & "," & Trim(strLatitud) & "," & Trim(strLongitud) & "," & Trim(strFechaTag) & ";"
                ElseIf CStr(CInt("&H" & Mid(strTAGTMDate, 21, 2)) And 3) = "2" Then
                    strCodeDesc = strCodeDesc & Mid(strTAGTMDate, 1, TAGSIZE) & "," & strFecha & "," & strHoras & "," & strMinutos & "," & strSegundos & "," & strAnio & ",OUT," & (Right("00" & CStr(lngTAGConfig), 2)) & "," & strHeader & "," & Trim(strLatitud) & "," & Trim(strLongitud) & "," & Trim(strFechaTag) & ";"
                ElseIf CStr(CInt("&H" & Mid(strTAGTMDate, 21, 2)) And 3) = "3" Then
                    strEventType = ""
                    ' Only configs 0-6 and 31 have event names. Any other value leaves the name
                    ' empty but still emits the record with its two-digit config.
                    If lngTAGConfig = 0 Then
                        strEventType = "GPSPOS"
                    ElseIf lngTAGConfig = 1 Then
                        strEventType = "PANIC"
                    ElseIf lngTAGConfig = 2 Then
                        strEventType = "MANDOWN"
                    ElseIf lngTAGConfig = 3 Then
                        strEventType = "IMMOBILITY"
                    ElseIf lngTAGConfig = 4 Then
                        strEventType = "LOWBATTERY"
                    ElseIf lngTAGConfig = 5 Then
                        strEventType = "EMPTYBATTERY"
                    ElseIf lngTAGConfig = 6 Then
                        strEventType = "LOWBATTERY2"
                    ElseIf lngTAGConfig = 31 Then
                        strEventType = "OLDTAG"
                    End If
                    strCodeDesc = strCodeDesc & Mid(strTAGTMDate, 1, TAGSIZE) & "," & strFecha & "," & strHoras & "," & strMinutos & "," & strSegundos & "," & strAnio & "," & strEventType & "," & (Right("00" & CStr(lngTAGConfig), 2)) & "," & strHeader & "," & Trim(strLatitud) & "," & Trim(strLongitud) & "," & Trim(strFechaTag) & ";"
                Else
                    strCodeDesc = strCodeDesc & Mid(strTAGTMDate, 1, TAGSIZE) & "," & strFecha & "," & strHoras & "," & strMinutos & "," & strSegundos & "," & strAnio & ",CC," & (Right("00" & CStr(lngTAGConfig), 2)) & "," & strHeader & "," & Trim(strLatitud) & "," & Trim(strLongitud) & "," & Trim(strFechaTag) & ";"
                End If
            Catch ex As Exception
                ' Any conversion failure, such as non-hex digits, ends the loop, and the records
                ' already appended are still returned.
                Exit For
            End Try
        Next lngDayCounter
        ' Returns an empty string when the header is valid but no record passes, as distinct from
        ' "ERROR" for a rejected header.
        Return strCodeDesc
    End Function

End Class
