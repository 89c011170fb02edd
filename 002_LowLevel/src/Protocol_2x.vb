''' <summary>
''' Builds the plain-text Protocol 2.x message. The header holds the serial number, a command tag,
''' the period, device flags, phone and IP fields, and a checksum. After it comes one record per
''' reading or alarm, and then CR LF. BuildPacket calls BuildSinglePacket for the optional first
''' record and then for each added record in list order. BuildSinglePacket asks BuildReadType for
''' the byte that packs a 5-bit task over a 3-bit mode. The class has no fields, so calls do not
''' affect each other.
''' </summary>
Public Class Protocol_2x


    ''' <summary>
    ''' Either optional argument may be Nothing, which just leaves those records out. PhoneNumber
    ''' must not be Nothing, because Trim is called on it. The same command drives both the header
    ''' tag and the read-type byte of every record.
    ''' </summary>
    Public Function BuildPacket(ByVal serialNumber As String, ByVal command As enum2xProt_DataType, ByVal period As Integer, ByVal GPSonBoard As Boolean, ByVal DisplayonBoard As Boolean, ByVal PhoneNumber As String, ByVal IPAddress As String, Optional ByVal FirstPacket As Protocol_2x_Data = Nothing, Optional ByVal AddedPackets As List(Of Protocol_2x_Data) = Nothing) As String

        'ATTENZIONE: Per ora la DLL genera solo pacchetti di tipo Grezzo,
        '            quindi non sfrutta il "checksum" binario.

        'A*123456789012345H 0300T065G1?****
        '       1         2         3
        '0123456789012345678901234567890
        'A*123456789012345H 0100T001G1?****
        Dim myPacket As String = ""
        Dim myCommand As String = ""
        Dim myPeriod As String = ""
        Dim myPhoneNumber As String = ""
        myCommand = ""
        Select Case command
            Case enum2xProt_DataType.Alarm
                myCommand = "*AL*"
            Case enum2xProt_DataType.Reading
                myCommand = "*RD*"
            Case Else
                myCommand = "*XX*"
        End Select
        ' Periods outside 1 to 12 fall back to T001. For example, 5 gives "T005" and 13 gives
        ' "T001".
        myPeriod = "T001"
        If period >= 1 And period <= 12 Then
            myPeriod = "T" & period.ToString.Trim.PadLeft(3, "0")
        End If

        'Gestione Telefono
        myPhoneNumber = "PHN" & Chr(34)
        myPhoneNumber += PhoneNumber.Trim & Chr(34) & ","
        ' The field is always 52 characters. "12345" becomes PHN"12345", (11 characters) followed
        ' by 41 question marks. A number longer than 46 characters loses its tail, including the
        ' closing quote and comma.
        myPhoneNumber = myPhoneNumber.PadRight(52, "?")
        myPhoneNumber = myPhoneNumber.Substring(0, 52)

        myPacket += serialNumber
        myPacket += "F 2.2"
        myPacket += myCommand
        myPacket += myPeriod
        myPacket += "G" & IIf(GPSonBoard, "1", "0")
        myPacket += IIf(DisplayonBoard, "1", "0")
        myPacket += "MRD00000"
        myPacket += "OF0000000000"
        myPacket += myPhoneNumber
        myPacket += "IP" & IPAddress
        ' The checksum covers every header character built so far and is framed by asterisks.
        ' Records appended afterwards carry their own checksums.
        myPacket += "*" & Protocol_Function.calcolachecksumString(myPacket) & "*"

        If FirstPacket IsNot Nothing Then
            myPacket += BuildSinglePacket(command, FirstPacket, False)
        End If

        If AddedPackets IsNot Nothing Then
            Dim singleAddedBox As Protocol_2x_Data
            For Each singleAddedBox In AddedPackets
                myPacket += BuildSinglePacket(command, singleAddedBox, True)
            Next
        End If

        Return myPacket & Chr(13) & Chr(10)
    End Function

    ''' <summary>
    ''' Writes "&gt;", then the tag zero-padded to at least 10 characters (longer tags are kept
    ''' whole), the event time as ddMMyyHHmm, the read-type byte and a checksum.
    ''' </summary>
    Private Function BuildSinglePacket(ByVal command As enum2xProt_DataType, ByVal pd As Protocol_2x_Data, ByVal addedPacket As Boolean) As String
        Dim myStdpacket As String = ""
        myStdpacket += ">"
        myStdpacket += pd.TagCode.PadLeft(10, "0")
        myStdpacket += pd.DateEvent.Day.ToString.Trim.PadLeft(2, "0")
        myStdpacket += pd.DateEvent.Month.ToString.Trim.PadLeft(2, "0")
        ' Mod 1000 keeps the year's last digits, so 2024 becomes "24".
        myStdpacket += (pd.DateEvent.Year Mod 1000).ToString.Trim.PadLeft(2, "0")
        myStdpacket += pd.DateEvent.Hour.ToString.Trim.PadLeft(2, "0")
        myStdpacket += pd.DateEvent.Minute.ToString.Trim.PadLeft(2, "0")

        myStdpacket += BuildReadType(command, pd, addedPacket)
        ' Substring(1) keeps the leading ">" out of the checksum.
        myStdpacket += Protocol_Function.calcolachecksumString(myStdpacket.Substring(1))

        Return myStdpacket
    End Function

    ''' <summary>
    ''' Returns two uppercase hex digits with the task in the top five bits and the mode in the low
    ''' three. The alarm codes fit the same layout: 0B, 13, 1B and 23 are tasks 1 to 4 with mode 3.
    ''' </summary>
    Private Function BuildReadType(ByVal command As enum2xProt_DataType, ByVal pd As Protocol_2x_Data, ByVal addedPacket As Boolean) As String
        Dim tmp As String = "00"

        Select Case command
            Case enum2xProt_DataType.Alive
                Select Case True
                    Case Else : tmp = "03"
                End Select

            Case enum2xProt_DataType.Alarm
                Select Case pd.AlarmType
                    Case enumSTDProt_AlarmType.Panic : tmp = "0B"
                    Case enumSTDProt_AlarmType.LossVert : tmp = "13"
                    Case enumSTDProt_AlarmType.ManDown : tmp = "1B"
                    Case enumSTDProt_AlarmType.LowBattery : tmp = "23"
                    Case Else : tmp = "00"
                End Select

                ' Records after the first ignore the alarm type: task 31 with mode 3 is "11111011"
                ' = 251 = "FB".
                If addedPacket = True Then
                    Dim binOldData As String
                    Dim binOldTask As String

                    binOldTask = Convert.ToString(31, 2).PadLeft(5, "0"C)
                    binOldData = Convert.ToString(3, 2).PadLeft(3, "0"C)

                    tmp = Hex(Convert.ToInt32(binOldTask + binOldData, 2))
                End If

            Case enum2xProt_DataType.Reading
                Dim binTask As String
                Dim binMode As String

                binTask = "00000"
                binMode = "000"

                If pd.Task <> 0 Then
                    binTask = Convert.ToString(pd.Task, 2).PadLeft(5, "0"C)
                End If

                If pd.ReadingType = enumSTDProt_ReadingType.Ingresso Then
                    binMode = Convert.ToString(1, 2).PadLeft(3, "0"C)
                ElseIf pd.ReadingType = enumSTDProt_ReadingType.Uscita Then
                    binMode = Convert.ToString(2, 2).PadLeft(3, "0"C)
                End If

                ' Task 5 with Ingresso gives "00101001" = 41 = "29". Task 0 with Uscita gives 2,
                ' which Hex writes as "2" and the final PadLeft turns into "02".
                tmp = Hex(Convert.ToInt32(binTask + binMode, 2))

        End Select


        Return tmp.PadLeft(2, "0"C)
    End Function


End Class
