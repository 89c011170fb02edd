''' <summary>
''' Builds the standard-protocol header and data strings. BuildHeader writes fields from a
''' Protocol_Standard_Header plus the current time in seconds since the epoch, then a checksum.
''' BuildData writes a type letter from PacketTypeToChar, an optional debug section, the record
''' count, one record per Protocol_Standard_Data from BuildSinglePacket, and a checksum over all of
''' it. Records use BuildReadType for the task/mode byte and BuildUTC for every date. Only the
''' WithGPS packet type adds coordinates and a GPS date.
''' </summary>
Public Class Protocol_Standard

    ''' <summary>
    ''' Layout: 7 serial characters, 2 firmware characters, 4 hex period digits, 1 date-mode digit,
    ''' 20 SIM characters, the epoch seconds in hex and 1 checksum character.
    ''' </summary>
    Public Function BuildHeader(ph As Protocol_Standard_Header) As String
        Dim d As New DateTime(1970, 1, 1, 0, 0, 0)
        Dim x As DateTime = Now
        Dim myString As String
        Dim converting As Integer = 0

        If ph.DateFormat = EnumDateFormat.UTC Then
            x = DateTime.UtcNow
        End If

        ' The date-mode digit is 0 for UTC without display, 1 for UTC with display, 2 for locale
        ' without display and 3 for locale with display.
        If ph.DateFormat = EnumDateFormat.UTC And ph.Display = True Then
            converting = 1
        End If

        If ph.DateFormat = EnumDateFormat.locale And ph.Display = False Then
            converting = 2
        End If

        If ph.DateFormat = EnumDateFormat.locale And ph.Display = True Then
            converting = 3
        End If

        myString = ""
        ' SerialNumber needs at least seven characters; Substring throws otherwise, and anything
        ' past the seventh is dropped.
        myString += ph.SerialNumber.Substring(0, 7)
        ' Firmware 2.3 becomes "2.3" or "2,3" depending on culture, is normalised to a dot, and
        ' then becomes "45".
        myString += Protocol_Function.calcolaFW(CStr(ph.Firmware).Trim.Replace(",", "."))
        ' Period 60 gives "003C". Values above FFFF keep only their first four hex digits.
        myString += Hex(ph.Period).PadLeft(4, "0").Substring(0, 4)
        myString += converting.ToString.Trim
        ' The SIM number is padded with "?" to 20 characters, and longer numbers are cut.
        myString += ph.SIMNUmber.PadRight(20, "?").Substring(0, 20)
        ' Seconds since the epoch, rounded and written in hex without padding, so the field's
        ' width depends on the value.
        myString += Hex(Convert.ToInt32((x - d).TotalSeconds))
        myString += Protocol_Function.calcolachecksumString(myString)

        Return myString

    End Function

    ''' <summary>
    ''' FirstPacket is required, so the count is 1 plus the added list; two added records give
    ''' "0003". PacketType picks the leading letter and whether GPS fields are written.
    ''' </summary>
    Public Function BuildData(ByVal PacketType As enumSTDProt_PacketType,
                              ByVal DataType As enumSTDProt_DataType,
                              ByVal FirstPacket As Protocol_Standard_Data,
                              Optional ByVal AddedPackets As List(Of Protocol_Standard_Data) = Nothing,
                              Optional ByVal DebugString As String = "") As String

        Dim numPackets As Integer = 1
        If AddedPackets IsNot Nothing Then
            numPackets += AddedPackets.Count
        End If

        Dim myDebugString As String = ""
        'Names/Addresses        Fields                                                                            Bytes    Start  Stop
        'Start of Data Packet   Start of Packet Character              => D                                         1        0       0 
        'Data String Length     Length of Data Packet                  => 0071                                      4        1       4
        'Data String           Data Packet Field                       => n .. s .. a .. d .. j .. p               < 9999   5       5+D
        'Start Reading Data    Start of Reading Character             => S                                         1        5+D     5+D
        'Number of Data Packets How many rows of data are recorded    => 0001                                      4        6+D     9+D
        'Start of Data Mode    Packet Field
        '   (0100)                                                    => R                                         1        10+D    10+D
        '   (1100)                                                    => P                                         1        10+D    10+D
        'Tag Code              Field                                   => 99002256DE                                10       11+D    20+D
        'Tag Reading Date      Field                                   => 9DC35603                                  8        21+D    28+D
        'Tag Reading Mode      Field                                   => 0B                                        2        29+D    30+D
        'Latitude              Field                                   => 0123ABCD                                  8        31+D    38+D
        'Longitude             Field                                   => 1234ABCD                                  8        39+D    46+D
        'Date                  Field                                   => 13CDAB56                                  8        47+D    54+D

        If DebugString.Trim <> "" Then
            ' "abc" becomes "D0003abc". The length counts the untrimmed text.
            myDebugString = "D" & DebugString.Length.ToString.PadLeft(4, "0"c) & DebugString
        End If

        BuildData = ""
        BuildData += PacketTypeToChar(PacketType, DataType)
        BuildData += myDebugString
        BuildData += numPackets.ToString.Trim.PadLeft(4, "0")
        BuildData += BuildSinglePacket(PacketType, DataType, FirstPacket, False)

        If AddedPackets IsNot Nothing Then
            Dim singleAddedBox As Protocol_Standard_Data
            For Each singleAddedBox In AddedPackets
                BuildData += BuildSinglePacket(PacketType, DataType, singleAddedBox, True)
            Next
        End If


        ' The closing checksum covers the type letter, the debug section, the count and all
        ' records, including their own checksum characters.
        BuildData += Protocol_Function.calcolachecksumString(BuildData)
    End Function

    ''' <summary>
    ''' Any PacketType other than WithoutGPS uses the second letter set. An unlisted DataType
    ''' returns the empty string, so the message gets no type letter.
    ''' </summary>
    Private Function PacketTypeToChar(ByVal PacketType As enumSTDProt_PacketType, ByVal DataType As enumSTDProt_DataType) As String
        PacketTypeToChar = ""

        If PacketType = enumSTDProt_PacketType.WithoutGPS Then
            Select Case DataType
                Case enumSTDProt_DataType.Alive
                    Return "X"
                Case enumSTDProt_DataType.Alarm
                    Return "A"
                Case enumSTDProt_DataType.Reading, enumSTDProt_DataType.OnlyTask
                    Return "R"
                Case enumSTDProt_DataType.LogEvent
                    Return "E"
            End Select
        Else
            Select Case DataType
                Case enumSTDProt_DataType.Alive
                    Return "Y"
                Case enumSTDProt_DataType.Alarm
                    Return "B"
                Case enumSTDProt_DataType.Reading, enumSTDProt_DataType.OnlyTask
                    Return "G"
                Case enumSTDProt_DataType.LogEvent
                    Return "E"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Uses the same byte layout as the 2.x builder: five task bits over three mode bits, as two
    ''' uppercase hex digits. LogEvent never comes here.
    ''' </summary>
    Private Function BuildReadType(ByVal DataType As enumSTDProt_DataType, ByVal stdPacketData As Protocol_Standard_Data, ByVal addedPacket As Boolean) As String
        Dim tmp As String = "00"

        Select Case DataType
            Case enumSTDProt_DataType.Alive
                Select Case True
                    Case Else : tmp = "03"
                End Select

            Case enumSTDProt_DataType.Alarm
                Select Case stdPacketData.AlarmType
                    Case enumSTDProt_AlarmType.Panic : tmp = "0B"
                    Case enumSTDProt_AlarmType.LossVert : tmp = "13"
                    Case enumSTDProt_AlarmType.ManDown : tmp = "1B"
                    Case enumSTDProt_AlarmType.LowBattery : tmp = "23"
                    Case Else : tmp = "00"
                End Select

                ' Added alarm records are always "FB" (task 31, mode 3), whatever their AlarmType.
                If addedPacket = True Then
                    Dim binOldData As String
                    Dim binOldTask As String

                    binOldTask = Convert.ToString(31, 2).PadLeft(5, "0"C)
                    binOldData = Convert.ToString(3, 2).PadLeft(3, "0"C)

                    tmp = Hex(Convert.ToInt32(binOldTask + binOldData, 2))
                End If

            Case enumSTDProt_DataType.Reading
                Dim binTask As String
                Dim binMode As String

                binTask = "00000"
                binMode = "000"

                If stdPacketData.Task <> 0 Then
                    binTask = Convert.ToString(stdPacketData.Task, 2).PadLeft(5, "0"C)
                End If

                ' Ingresso is mode 001 and Uscita 010, and anything else stays 000. Task 2 with
                ' Uscita gives "00010010" = "12".
                If stdPacketData.ReadingType = enumSTDProt_ReadingType.Ingresso Then
                    binMode = Convert.ToString(1, 2).PadLeft(3, "0"C)
                ElseIf stdPacketData.ReadingType = enumSTDProt_ReadingType.Uscita Then
                    binMode = Convert.ToString(2, 2).PadLeft(3, "0"C)
                End If

                tmp = Hex(Convert.ToInt32(binTask + binMode, 2))

            ' OnlyTask keeps the mode bits at zero, so task 3 gives "00011000" = "18".
            Case enumSTDProt_DataType.OnlyTask
                'Nello standard non ci sono certezze
                '(le vecchie dll non supportano questo tipo di pacchetto standard)
                Dim binTask As String
                Dim binMode As String

                binTask = "00000"
                binMode = "000"

                If stdPacketData.Task <> 0 Then
                    binTask = Convert.ToString(stdPacketData.Task, 2).PadLeft(5, "0"C)
                End If

                tmp = Hex(Convert.ToInt32(binTask + binMode, 2))

        End Select


        Return tmp.PadLeft(2, "0"C)
    End Function

    ''' <summary>
    ''' Log-event records hold a four-character code and the event date. Other records hold the tag,
    ''' event date, read type and, for WithGPS, latitude, longitude and GPS date. Each record ends
    ''' with a checksum over its own characters.
    ''' </summary>
    Private Function BuildSinglePacket(ByVal PacketType As enumSTDProt_PacketType, ByVal DataType As enumSTDProt_DataType, ByVal stdPacketData As Protocol_Standard_Data, ByVal addedPacket As Boolean) As String
        Dim myStdpacket As String = ""

        If DataType = enumSTDProt_DataType.LogEvent Then
            If stdPacketData.LogEventString <> "" Then
                ' A non-empty LogEventString wins over LogEventType. It is zero-padded and cut to
                ' four characters, so "5C" gives "005C" and "12345" gives "1234".
                myStdpacket += stdPacketData.LogEventString.PadLeft(4, "0").Substring(0, 4)
            Else
                Select Case stdPacketData.LogEventType
                    Case enumSTDProt_LogEventType.Shock : myStdpacket += "0020"
                    Case enumSTDProt_LogEventType.UsbIN : myStdpacket += "005C"
                    Case enumSTDProt_LogEventType.UsbOUT : myStdpacket += "005B"
                    Case Else : myStdpacket += "0000"
                End Select
            End If
            myStdpacket += BuildUTC(stdPacketData.DateEvent)

        Else
            ' The trimmed tag is padded and cut to exactly 10 characters, so "ABC" becomes
            ' "0000000ABC".
            myStdpacket += stdPacketData.TagCode.Trim.PadLeft(10, "0").Substring(0, 10)
            myStdpacket += BuildUTC(stdPacketData.DateEvent)
            myStdpacket += BuildReadType(DataType, stdPacketData, addedPacket)

            If PacketType = enumSTDProt_PacketType.WithGPS Then
                myStdpacket += Protocol_Function.ConvertLatitudeStandardHexFormat(stdPacketData.Latitude)
                myStdpacket += Protocol_Function.ConvertLongitudeStandardHexFormat(stdPacketData.Longitude)
                myStdpacket += BuildUTC(stdPacketData.GPSDate)
            End If
        End If


        myStdpacket += Protocol_Function.calcolachecksumString(myStdpacket)

        Return myStdpacket
    End Function

    ''' <summary>
    ''' A date in 1900 or earlier, including an unset DateTime, encodes as eight zeros, and so does
    ''' an empty conversion result. A longer result is cut to eight characters.
    ''' </summary>
    Private Function BuildUTC(ByVal d As DateTime) As String
        If d.Year <= 1900 Then
            Return "00000000"
        End If

        'Attenzione, tutte le date gestite sono UTC
        Dim tmp As String = ut.DateToHex(d)
        If tmp = "" Then
            Return "00000000"
        Else
            Return tmp.PadLeft(8, "0"c).Substring(0, 8)
        End If
    End Function

End Class
