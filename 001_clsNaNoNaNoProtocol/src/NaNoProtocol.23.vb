#Region "Imports"

Imports System
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Sockets
Imports MySerialPort_NET_Namespace

#End Region

Partial Public Class NaNoProtocol

#Region "NaNo Frame functions"

#Region "Read values with timing"

    ''' <summary>
    ''' This function will read the records or samples stored in NaNo memory.
    ''' </summary>
    ''' <param name="DeviceDestination">Only for TCPIP usage</param>
    ''' <param name="DeviceSource">Only for TCPIP usage</param>
    ''' <returns>A string that contains the readings separated by semicolon (";"); 
    ''' If a reading in the list is followed by ",I"; ",O" or ",A", it is respectively an input/output reading. Where ",A" is the end of airborne state interval, 
    ''' while ",O" is the end of in airborne state interval; Null string if an error occours</returns>
    ''' <remarks></remarks>
    Private Function privGetReadings(Optional ByVal DeviceDestination As String = "",
                              Optional ByVal DeviceSource As String = "") As String
        Dim iPosFrameReply As Integer = -1
        Dim CmdBuffer As String = ""
        Dim STRdate As String = ""
        Dim strDeviceFw As String
        Dim Posizione As Integer
        Dim k As Integer
        Dim t As Integer
        Dim i As Integer
        Dim Ora As String
        Dim iInOutAirborne As Long
        Dim iLowestBits As Long
        Dim iNonLowestBits As Long
        Dim j As Integer
        Dim FreeSPace As Integer
        Dim PayloadSize As Integer
        Dim strLTRDW As String = ""
        Dim strTAG As String = ""
        Dim boolFirstRow As Boolean
        Dim SubStr As String
        Dim ReadingDateTime As DateTime
        Dim Minuto As String
        Dim Anno As String
        Dim Giorno As String
        Dim Mese As String
        Dim Secondi As String
        Dim tmpStr As String
        Dim strInOut As String

        Dim retStr As String = ""
        Dim DeviceType As String = ""

        Posizione = 0
        k = 0
        j = 0
        boolFirstRow = False
        SubStr = ""
        PayloadSize = &H17
        privGetReadings = ""

        Try

            ' DoEvents in the loops below lets UI events call back into this class while a
            ' transfer runs. While Busy is set, such calls return at once and send no command.
            If Busy = True Then Return retStr
            Busy = True

            ' Readings are only downloaded over the serial link. A TCPIP link gets the text "NOT
            ' AVAILABLE".
            If CommType = "TCPIP" Then
                Busy = False
                Return "NOT AVAILABLE"
            End If

            If privDeviceFw = "" Then
                strDeviceFw = cmdVER(CommType, True, "", "")
            Else
                strDeviceFw = privDeviceFw & " ->"
            End If

            If strDeviceFw = "" Then
                Busy = False
                Exit Function
            Else
                ' Keeps the text between the second "." and " ->", with its dots removed. For
                ' "AB.C.1.05 ->" that is "1.05", giving "105". With no "." the string is left as
                ' it is, and with only one "." the function returns empty. The cached privDeviceFw
                ' gets " ->" appended so it parses like a device reply.
                Posizione = InStr(strDeviceFw, ".")
                If Posizione > 0 Then
                    k = InStr(Posizione + 1, strDeviceFw, ".")
                    If k > 0 Then
                        j = InStr(k + 1, strDeviceFw, " ->")
                        strDeviceFw = Mid(strDeviceFw, k + 1, j - k - 1)
                        strDeviceFw = Replace(strDeviceFw, ".", "")
                    Else
                        Busy = False
                        Exit Function
                    End If
                End If
            End If
            ' Every function in this file returns at once while Busy is set, so the flag is
            ' cleared before calling GetReadingsNo and privGetNaNoType and set again after them.
            Busy = False

            'Checks is there are readings in the device memory

            iPosFrameReply = CInt(GetReadingsNo())

            Busy = True

            ' No stored readings, or a count of zero or less, ends with an empty result.
            If iPosFrameReply <= 0 Then
                Busy = False
                Exit Function
            Else
                Busy = False
            End If

            'Identify the NaNo device
            DeviceType = privGetNaNoType("", "")
            Busy = True
            If DeviceType = "ERROR" Then
                Busy = False
                Exit Function
            End If

            Busy = True
            CmdBuffer = cmdLTR(False, CommType, "", "")

            '   2.	The command answer LTRDWNOK*<DataSize.PayloadSize.NumFrames>\n
            'the reply will be formatted in 12 hex characters
            'for the first 4 hex characters: DataSize
            'for the second 4 hex characters: PayloadSize
            'for the last 4 hex characters: NumFrames
            If Mid(CmdBuffer, 1, 8) = "LTRDWNOK" Then

                ' 3 Positive OK: transferrin of ONE frame for every NumFrames. Each frame  is terminated with a \n.
                'NaNo sends up to 4 row s of 48 digits, each terminated with a line feed (“\n”=chr$(10)). 
                'the following function will cancel the LF character and put together the frames as static
                If UBound(matrStr) = 0 And matrStr(0) = "" Then
                    Busy = False
                    Exit Function
                Else
                    For I = LBound(matrStr) To UBound(matrStr)
                        System.Windows.Forms.Application.DoEvents()
                        ' Every 1000 rows Busy is cleared so TimerCOMIsOpenWT_Tick runs with the
                        ' flag clear. It is set again before the next row.
                        If (I Mod 1000) = 0 Then
                            System.Windows.Forms.Application.DoEvents()
                            Busy = False
                            TimerCOMIsOpenWT_Tick(Nothing, Nothing)
                            Busy = True
                        End If
                        ' Drops the last character of each row. Rows hold the tag in characters
                        ' 1-10, the time in 11-18 and the flag byte in 19-20. An empty row gives
                        ' Mid a length of -1, which throws, so the outer Catch ends the download
                        ' and returns "ERROR".
                        matrStr(I) = Mid(matrStr(I), 1, Len(matrStr(I)) - 1)

                        strTAG = Mid(matrStr(I), 1, TAGSIZE)

                        ' Characters 11-18 are eight hex digits of seconds since 1970-01-01 UTC.
                        ' Multiplying by 10000000 gives 100-ns ticks, and adding
                        ' 116444736000000000 moves the origin to the FILETIME epoch of 1601. For
                        ' example "0000003C" is 60 seconds, giving 1970-01-01 00:01:00 UTC.
                        ReadingDateTime = System.DateTime.FromFileTimeUtc(10000000L * CType("&H" & Mid(matrStr(I), 11, 8), Long) + 116444736000000000L)
                        STRdate = formattadataora(ReadingDateTime)

                        ' These fields are cut at fixed positions 9, 6, 3, 12, 15 and 18 of the
                        ' formattadataora output, so any change to that format shifts every field.
                        Giorno = Mid(STRdate, 9, 2)
                        Mese = Mid(STRdate, 6, 2)
                        Anno = Mid(STRdate, 3, 2)
                        Ora = Mid(STRdate, 12, 2)
                        Minuto = Mid(STRdate, 15, 2)
                        Secondi = Mid(STRdate, 18, 2)


                        Try
                            ' The flag byte is characters 19-20. Its upper five bits (mask &HF8,
                            ' shifted right by 3) give a number from 0 to 31, written as two
                            ' decimal digits. Its lowest two bits choose the letter. For example
                            ' &H2A gives 40 >> 3 = 5, written "05", and &H2A And 3 = 2, written
                            ' ",O".
                            iLowestBits = CType("&H" & Mid(matrStr(I), 19, 2), Long) And &HF8

                        Catch ex As Exception
                            iLowestBits = 0
                        End Try

                        iInOutAirborne = iLowestBits
                        iInOutAirborne = iInOutAirborne >> 3

                        strInOut = Hex(iInOutAirborne)
                        ' Formatting as hex and parsing back as hex returns the same number, so
                        ' iLowestBits still holds the shifted value 0-31.
                        iLowestBits = CType("&H" & strInOut, Long)

                        ' Low bits 1, 2 and 3 give I, O and A, and 0 gives C. Every record ends
                        ' with ";".
                        If (CType("&H" & Mid(matrStr(I), 19, 2), Integer) And &H3).ToString = "1" Then
                            privGetReadings = privGetReadings + strTAG & "," & Giorno & "," & Mese & "," & Anno & "," & Ora & "," & Minuto & "," & Secondi & ",I," & Right("00" & iLowestBits.ToString, 2) & ";"
                        ElseIf (CType("&H" & Mid(matrStr(I), 19, 2), Integer) And &H3).ToString = "2" Then
                            privGetReadings = privGetReadings & strTAG & "," & Giorno & "," & Mese & "," & Anno & "," & Ora & "," & Minuto & "," & Secondi & ",O," & Right("00" & iLowestBits.ToString, 2) & ";"
                        ElseIf (CType("&H" & Mid(matrStr(I), 19, 2), Integer) And &H3).ToString = "3" Then
                            privGetReadings = privGetReadings & strTAG & "," & Giorno & "," & Mese & "," & Anno & "," & Ora & "," & Minuto & "," & Secondi & ",A," & Right("00" & iLowestBits.ToString, 2) & ";"
                        Else
                            privGetReadings = privGetReadings & strTAG & "," & Giorno & "," & Mese & "," & Anno & "," & Ora & "," & Minuto & "," & Secondi & ",C," & Right("00" & iLowestBits.ToString, 2) & ";"
                        End If
                    Next
                End If
            Else
                privGetReadings = "ERROR"
            End If

            Busy = False

        Catch ex As Exception
            ' Any exception ends the download, and "ERROR" is returned in place of the rows
            ' already appended. A message box appears only when boolShowError is set.
            privGetReadings = "ERROR"
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try

    End Function


    ''' <summary>
    ''' This function is used to download the taglist recorded inside the device.
    ''' </summary>
    ''' <param name="DeviceDestination">Only for TCPIP usage</param>
    ''' <param name="DeviceSource">Only for TCPIP usage</param>
    ''' <returns>a string is returned that contain the taglist record by the NaNo. 
    ''' string records are semicolon separated, and each record is made by TagSerialNumber"," followed by the TagLocation string. 
    ''' Null string will be returned if there is any error.</returns>
    ''' <remarks></remarks>
    Private Function privGetTagList(Optional ByVal DeviceDestination As String = "",
                             Optional ByVal DeviceSource As String = "") As String
        Dim i As Integer
        Dim TAGReply As String = ""
        Dim j As Integer = 0
        Dim tmpIndex As String = ""
        Dim tmpTagSN As String = ""
        Dim tmpTagPos As String = ""
        Dim retvaltagList As String = ""

        Try

            If Busy = True Then Return retvaltagList
            Busy = True

            If CommType = "TCPIP" Then
                Busy = False
                Return "NOT AVAILABLE"
            End If

            Busy = True

            ' The device holds 450 slots, addressed by three-digit indexes "000" to "449". For
            ' example slot 7 is sent as "007".
            For j = 0 To 449
                System.Windows.Forms.Application.DoEvents()
                tmpIndex = Right("000" & j, 3)
                TAGReply = cmdWAY(tmpIndex, CommType, "", "")
                If Mid(TAGReply, 1, 5) = "*<WAY" Then
                    ' "FF" at characters 142-143 marks the first unused slot, so the list gathered
                    ' up to there is returned.
                    If Mid(TAGReply, 142, 2) = "FF" Then
                        Busy = False
                        Return retvaltagList
                    Else
                        ' The reply carries the 10-character serial at 10-19 and a 120-character
                        ' location at 20-139. The location is padded with Chr(&HFF) bytes, which
                        ' are stripped.
                        tmpTagSN = Mid(TAGReply, 10, 10)
                        tmpTagPos = Mid(TAGReply, 20, 120)
                        tmpTagPos = Replace(tmpTagPos, Chr(&HFF), "")
                        retvaltagList += tmpTagSN & "," & tmpTagPos & ";"
                    End If
                Else
                    ' A reply without "*<WAY" replaces everything gathered with "ERROR", and the
                    ' loop stops.
                    retvaltagList = "ERROR"
                    Exit For
                End If
            Next
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
        Return retvaltagList

    End Function

    ''' <summary>
    ''' This function is used to upload the taglist to be recorded inside the device.
    ''' </summary>
    ''' <param name="strTagList"> The string to be passed to the device contains the taglist records to upload separated by semicolon, 
    ''' and each record is made by TagSerialNumber"," followed by the TagLocation string. A maximum of 450 records can be stored, so the length in terms of characters must not be greater than (10+120+2)*450.</param>
    ''' <param name="DeviceDestination">Only for TCPIP usage</param>
    ''' <param name="DeviceSource">Only for TCPIP usage</param>
    ''' <returns>True if the action is completed successfully, false if an error occours</returns>
    ''' <remarks></remarks>
    Public Function privSetTagList(ByVal strTagList As String, 
                             Optional ByVal DeviceDestination As String = "",
                             Optional ByVal DeviceSource As String = "") As Boolean
        Dim retVal As Boolean = False
        Dim iWayReply As Integer = 0
        Dim Records() As String = Nothing
        Dim Record() As String = Nothing
        Dim WayReply As String = ""
        Dim RecordToUpload As String = ""
        Dim DefaultTagLoc As String = ""

        Try

            If Busy = True Then Return retVal
            Busy = True

            ' Each record must end in ";". The loop stops at UBound - 1, so text after the last
            ' ";" is never sent. "A,x;B,y;" splits into three elements and uploads two.
            Records = Split(strTagList, ";")
            ' This builds 121 copies of Chr(&HFF), one more than the 120-character slot, so Left
            ' below always yields exactly 120 characters. For example "Gate" becomes "Gate"
            ' followed by 116 &HFF.
            For i As Integer = 0 To 120
                DefaultTagLoc = DefaultTagLoc & Chr(&HFF)
            Next

            If CommType = "TCPIP" Then
                Busy = False
                Return retVal
            End If

            ' Index "999" is the same call privClearTagList makes, so the list is cleared first
            ' and then written from slot "000" upward.
            WayReply = cmdWAYW("999", "", "", "", "", CommType, "", "")
            If Mid(WayReply, 1, 6) <> "WAYWOK" Then
                Busy = False
                Exit Function
            Else
                RecordToUpload = ""
                For iWayReply = 0 To UBound(Records) - 1
                    ' A record without a comma makes Record(1) throw. The Catch then returns
                    ' False, with the earlier records already written.
                    Record = Split(Records(iWayReply), ",")
                    RecordToUpload = Left(Record(1) & DefaultTagLoc, 120)
                    WayReply = cmdWAYW(Right("000" & iWayReply, 3), "000", Record(0), RecordToUpload, "000000", CommType, "", "")
                    If Mid(WayReply, 1, 6) <> "WAYWOK" Then
                        Busy = False
                        Exit Function
                    End If
                Next
            End If
            ' An empty strTagList clears the device list, sends no record and still returns True.
            retVal = True
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' This function allows to delete the taglist rows from the NaNo memory
    ''' </summary>
    ''' <param name="DeviceDestination">Only for TCPIP usage</param>
    ''' <param name="DeviceSource">Only for TCPIP usage</param>
    ''' <returns>True if the action is completed successfully, false if an error occours</returns>
    ''' <remarks></remarks>
    Public Function privClearTagList(Optional ByVal DeviceDestination As String = "",
                                  Optional ByVal DeviceSource As String = "") As Boolean
        Dim WayReply As String = ""
        Dim retVal As Boolean = False
        Try

            If Busy = True Then Return retVal
            Busy = True

            If CommType = "TCPIP" Then
                Busy = False
                Return retVal
            End If

            WayReply = cmdWAYW("999", "", "", "", "", CommType, "", "")
            If Mid(WayReply, 1, 6) <> "WAYWOK" Then
                Busy = False
                Exit Function
            End If
            retVal = True
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' This function will return the current reading mode.
    ''' </summary>
    ''' <returns>InOutAirborneReadingOn and WithMessagesReadingOn values separated by a comma</returns>
    ''' <remarks></remarks>
    Private Function privGetReadingMode(Optional ByVal DeviceDestination As String = "",
                                Optional ByVal DeviceSource As String = "") As String
        Dim LGMReply As String = ""
        Dim iIOReading As String = ""
        Dim iMsgReading As String = ""
        Dim retVal As String = ""

        Try

            If Busy = True Then Return retVal
            Busy = True

            If CommType = "TCPIP" Then
                LGMReply = cmdLGM(CommType, DeviceDestination, DeviceSource)
                If Mid(LGMReply, 1, 4) = "LGM," Then
                    ' In the reply "LGM,ab", character 5 is the message flag and character 6 the
                    ' in/out flag. "LGM,11" gives "CC,WM" and "LGM,00" gives "IO,NM".
                    iIOReading = Mid(LGMReply, 6, 1)
                    iMsgReading = Mid(LGMReply, 5, 1)
                    If iIOReading = "1" Then
                        iIOReading = "CC"
                    Else
                        iIOReading = "IO"
                    End If
                    If iMsgReading = "1" Then
                        iMsgReading = "WM"
                    Else
                        iMsgReading = "NM"
                    End If
                    retVal = iIOReading & "," & iMsgReading
                Else
                    retVal = "ERROR"
                End If
            Else
                LGMReply = cmdLGM(CommType, "", "")
                If Mid(LGMReply, 1, 4) = "LGM," Then
                    iIOReading = Mid(LGMReply, 6, 1)
                    iMsgReading = Mid(LGMReply, 5, 1)
                    If iIOReading = "1" Then
                        iIOReading = "CC"
                    Else
                        iIOReading = "IO"
                    End If
                    If iMsgReading = "1" Then
                        iMsgReading = "WM"
                    Else
                        iMsgReading = "NM"
                    End If
                    retVal = iIOReading & "," & iMsgReading
                Else
                    retVal = "ERROR"
                End If
            End If
            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' This function will set the current reading mode, like what are the sample downloaded during readings.
    ''' </summary>
    ''' <param name="InOutReadingON">True if you want that only readings with airborne flag are stored in device memory, false if you want to have a record of each sample.</param>
    ''' <param name="WithMessagesReadingOn">True if the NaNo has to record also the custom messages set as described in the doc</param>
    ''' <returns>True if the action is completed successfully, false if an error occours</returns>
    ''' <remarks></remarks>
    Private Function privSetReadingMode(ByVal InOutReadingON As Boolean,
                                  ByVal WithMessagesReadingOn As Boolean,
                                 Optional ByVal DeviceDestination As String = "",
                                  Optional ByVal DeviceSource As String = "") As Boolean
        Dim LGMWReply As String = ""
        Dim strCMD As String = ""
        Dim retVal As Boolean = False

        If CommType = "TCPIP" Then
            Try

                If Busy = True Then Return retVal
                Busy = True

                ' strCMD follows the LGM reply layout: first the message flag, then "0" for in/out
                ' mode and "1" otherwise. InOutReadingON True with messages off sends "00", which
                ' privGetReadingMode reads back as "IO,NM".
                If WithMessagesReadingOn = True Then
                    strCMD = "1"
                Else
                    strCMD = "0"
                End If

                If InOutReadingON = True Then
                    strCMD = strCMD & "0"
                Else
                    strCMD = strCMD & "1"
                End If

                LGMWReply = cmdLGMW(strCMD, CommType, DeviceDestination, DeviceSource)

                If Mid(LGMWReply, 1, 6) = "LGMWOK" Then
                    retVal = True
                End If
                Busy = False

            Catch ex As Exception
                Busy = False
                If boolShowError = True Then
                    MsgBox(ex.Message)
                End If
            End Try
        Else
            Try

                If Busy = True Then Return retVal
                Busy = True

                If WithMessagesReadingOn = True Then
                    strCMD = "1"
                Else
                    strCMD = "0"
                End If

                If InOutReadingON = True Then
                    strCMD = strCMD & "0"
                Else
                    strCMD = strCMD & "1"
                End If

                LGMWReply = cmdLGMW(strCMD, CommType, "", "")

                If Mid(LGMWReply, 1, 6) = "LGMWOK" Then
                    retVal = True
                End If
                Busy = False

            Catch ex As Exception
                Busy = False
                If boolShowError = True Then
                    MsgBox(ex.Message)
                End If
            End Try
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' This function will get the current battery power and current status
    ''' </summary>
    ''' <returns>Will return three integers separated by comma:
    ''' What is returned is this data set: BatteryCurrentV, BatteryCurrentA, ChargingStatus, CommStatus.
    ''' The first integer is the value of the battery power in mV 
    ''' The second parameter is the current drawn by the NaNo in mA 
    ''' The third parameter is the charging status and can be “CHRGON” or “CHRGOFF”.
    ''' The fourth parameter is the communication status, and it yields one of the following short strings:
    '''  "CONNUSBOK" = USB is connected and communication can pass Good
    '''  "CONNUSBBAD" = USB is connected but communication does not pass
    '''  "NOUSB" = USB is not connected
    ''' </returns>
    ''' <remarks></remarks>
    Private Function privGetBatteryInfo(Optional ByVal DeviceDestination As String = "",
                                Optional ByVal DeviceSource As String = "") As String
        Dim BTRRDReply As String = ""
        Dim DataArrayReply() As String
        Dim i As Integer
        Dim retVal As String = ""

        Try

            If Busy = True Then Return retVal
            Busy = True

            If CommType = "TCPIP" Then
                BTRRDReply = cmdBTRRD(CommType, DeviceDestination, DeviceSource)
            Else
                BTRRDReply = cmdBTRRD(CommType, "", "")
            End If

            If Mid(BTRRDReply, 1, 6) = "BTRRD," Then
                ' Fields after "BTRRD," are split on ";". Field 1 must hold "BATMV:" or the result
                ' is "N/A". A reply with fewer than two fields throws and returns empty.
                DataArrayReply = Split(Mid(BTRRDReply, 7), ";")
                If InStr(UCase(DataArrayReply(1)), "BATMV:") > 0 Then
                    ' Only fields 1, 2, 3, 6 and 7 are used. They give the BATMV value, the BAR
                    ' value, CHRGON or CHRGOFF, the IBATMA value and the USB word, in that order.
                    ' The removed prefixes include a leading space, so a field without that space
                    ' keeps its label.
                    For i = 0 To UBound(DataArrayReply)
                        If i = 1 Then
                            DataArrayReply(i) = Replace(UCase(DataArrayReply(i)), " BATMV:", "")
                            retVal = retVal & DataArrayReply(i) & ","
                        ElseIf i = 2 Then
                            DataArrayReply(i) = Replace(UCase(DataArrayReply(i)), " BAR:", "")
                            retVal = retVal & DataArrayReply(i) & ","
                        ElseIf i = 3 Then
                            DataArrayReply(i) = Replace(UCase(DataArrayReply(i)), " CHRG:", "")
                            If DataArrayReply(i) = "1" Then
                                retVal = retVal & "CHRGON" & ","
                            Else
                                retVal = retVal & "CHRGOFF" & ","
                            End If
                        ElseIf i = 6 Then
                            DataArrayReply(i) = Replace(UCase(DataArrayReply(i)), " IBATMA:", "")
                            retVal = retVal & DataArrayReply(i) & ","
                        ElseIf i = 7 Then
                            ' Characters 6-7 of field 7 hold the USB code. A code other than 04,
                            ' 01 or 02 adds nothing, leaving the result ending in a comma.
                            DataArrayReply(i) = Mid(DataArrayReply(i), 6, 2)
                            If DataArrayReply(i) = "04" Then
                                retVal = retVal & "CONNUSBOK"
                            ElseIf DataArrayReply(i) = "01" Then
                                retVal = retVal & "CONNUSBBAD"
                            ElseIf DataArrayReply(i) = "02" Then
                                retVal = retVal & "NOUSB"
                            End If
                        End If
                    Next
                Else
                    retVal = "N/A"
                End If
            Else
                retVal = "ERROR"
            End If
            Busy = False

        Catch ex As Exception
            ' Errors here are swallowed without a message box, and the result is empty.
            Busy = False
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' This function gets the custom message set using the SetMessages function
    ''' </summary>
    ''' <param name="DeviceDestination">Only for TCPIP usage</param>
    ''' <param name="DeviceSource">Only for TCPIP usage</param>
    ''' <returns>Command exits if the action is completed successfully.
    ''' Returns null sting if the action is not completed successfully </returns>
    ''' <remarks></remarks>
    Private Function privGetMessages(Optional ByVal DeviceDestination As String = "",
                              Optional ByVal DeviceSource As String = "") As String
        Dim SCSReply As String = ""
        Dim DataArrayReply() As String
        Dim i As Integer
        Dim tmpretStr As String = ""
        Dim j As Integer
        Dim retVal As String = ""

        Try

            If Busy = True Then Return retVal
            Busy = True

            If CommType = "TCPIP" Then
                SCSReply = cmdSCS(CommType, DeviceDestination, DeviceSource)
                If Mid(SCSReply, 1, 4) = "SCS," Then
                    DataArrayReply = Split(Mid(SCSReply, 5), ControlChars.Tab)
                    For i = 0 To UBound(DataArrayReply)
                        ' Only the first 30 tab-separated fields are kept, joined with commas.
                        If i < 30 Then
                            If i > 0 Then
                                tmpretStr = tmpretStr & "," & DataArrayReply(i)
                            Else
                                tmpretStr = DataArrayReply(i)
                            End If
                        End If
                    Next

                    ' After the loop, i equals the number of fields. With 5 fields, i is 5 and 25
                    ' commas are added, giving 29 commas in total. With 30 or more fields nothing
                    ' is added.
                    If i < 30 Then
                        For j = i + 1 To 30
                            tmpretStr = tmpretStr & ","
                        Next
                    End If
                    retVal = tmpretStr
                Else
                    retVal = "ERROR"
                End If
            Else
                SCSReply = cmdSCS(CommType, "", "")
                If Mid(SCSReply, 1, 4) = "SCS," Then
                    DataArrayReply = Split(Mid(SCSReply, 5), ControlChars.Tab)
                    For i = 0 To UBound(DataArrayReply)
                        If i < 30 Then
                            If i > 0 Then
                                tmpretStr = tmpretStr & "," & DataArrayReply(i)
                            Else
                                tmpretStr = DataArrayReply(i)
                            End If
                        End If
                    Next

                    If i < 30 Then
                        For j = i + 1 To 30
                            tmpretStr = tmpretStr & ","
                        Next
                    End If
                    retVal = tmpretStr
                Else
                    retVal = "ERROR"
                End If

            End If
            Busy = False

        Catch ex As Exception
            Busy = False

            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' This function will set the custom message. It will be a serial of strings available when reading the samples from memory (DLR command) and when getting the reading status (GRS command)
    ''' </summary>
    ''' <param name="Messages">Array of strings to set as message (Max 30); the maximum length of a message is the 18 character; more than 18 characters will be cut by ignoring the extra characters in the front. At least one empty string shall be given as input (in order to get at least one message shift)</param>
    ''' <returns>True if the command is completed correctly</returns>
    ''' <remarks></remarks>
    Public Function SetMessages(ByVal Messages() As String) As Boolean Implements _NaNoProtocol.SetMessages
        Dim SCSWReply As String = ""
        Dim TmpSCS As String = ""
        Dim Messaggio As String = ""
        Dim ToSend As String = ""
        Dim i As Integer
        Dim retVal As Boolean = False

        Try

            If Busy = True Then Return retVal
            Busy = True

            If CommType = "TCPIP" Then
                ' Over TCPIP the addresses come from TCPIPDestSerialNo and TCPIPMySerialNo,
                ' because this function takes no destination parameters.
                Dim RTDestStr As String = TCPIPDestSerialNo
                Dim RTSerStr As String = TCPIPMySerialNo
                ToSend = ""
                ' ToSend is 18 tabs, the width of one message slot. It is used both as padding and
                ' as the trailing field.
                For i = 0 To 17
                    ToSend = ToSend + ControlChars.Tab
                Next

                TmpSCS = ""
                ' Fewer than 30 messages are padded with empty strings so exactly 30 slots are
                ' always sent, and entries past index 29 are ignored. A Messages of Nothing makes
                ' UBound throw, and the function returns False.
                If UBound(Messages) < 29 Then
                    Dim intFirstNew As Integer = UBound(Messages) + 1
                    ReDim Preserve Messages(29)
                    For i = intFirstNew To 29
                        Messages(i) = ""
                    Next
                End If

                For i = 0 To 29
                    ' Each slot is exactly 18 characters: the message padded with tabs and cut by
                    ' Left, which keeps the first 18. "Gate" becomes "Gate" plus 14 tabs, and an
                    ' empty message becomes 18 tabs. The whole payload is 30 * 18 + 18 = 558
                    ' characters.
                    Messaggio = Left(Messages(i) & ToSend, 18)
                    TmpSCS = TmpSCS & Messaggio
                Next

                TmpSCS = TmpSCS & ToSend
                SCSWReply = cmdSCSW(TmpSCS, CommType, RTDestStr, RTSerStr)

                If Mid(SCSWReply, 1, 6) = "SCSWOK" Then
                    retVal = True
                End If

            Else
                ToSend = ""
                For i = 0 To 17
                    ToSend = ToSend + ControlChars.Tab
                Next

                TmpSCS = ""
                If UBound(Messages) < 29 Then
                    Dim intFirstNew As Integer = UBound(Messages) + 1
                    ReDim Preserve Messages(29)
                    For i = intFirstNew To 29
                        Messages(i) = ""
                    Next
                End If

                For i = 0 To 29
                    Messaggio = Left(Messages(i) + ToSend, 18)
                    TmpSCS = TmpSCS & Messaggio
                Next

                TmpSCS = TmpSCS & ToSend
                SCSWReply = cmdSCSW(TmpSCS, CommType, "", "")

                If Mid(SCSWReply, 1, 6) = "SCSWOK" Then
                    retVal = True
                End If
            End If
            Busy = False

        Catch ex As Exception
            Busy = False

            If boolShowError = True Then
                MsgBox(ex.Message)
            End If

        End Try

        Return retVal

    End Function

#End Region

#End Region

End Class
