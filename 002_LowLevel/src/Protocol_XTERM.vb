''' <summary>
''' Turns the rows of a Read_Dev_Table into one read message. It writes a fixed header with empty
''' phone and IP fields and a checksum. Then, for each row, it writes "&gt;", the tag, the
''' ddMMyyHHmm time, the task/mode byte and that record's checksum. Unlike Protocol_2x.BuildPacket,
''' no CR LF is appended.
''' </summary>
Public Class Protocol_XTERM
    Public Function buildPacketXTerm(ByVal SerialNumber As String, ByVal Firmware As String, ByVal dtRead As Read_Dev_Table) As String
        Dim myPhoneNumber As String = ""
        Dim myPacket As String = ""
        Dim StdPacket As String

        myPacket += SerialNumber
        ' The firmware is right-aligned in a field of four spaces.
        myPacket += "F" & Firmware.PadLeft(4, " "c)
        myPacket += "*RD*"
        myPacket += "T255"
        myPacket += "G0"
        myPacket += "1" ' Giu 2015 1M E GSM, 0 ---> BS 
        myPacket += "MRD10004"
        myPacket += "OF0000000000"

        'Gestione Telefono
        myPacket += "PHN" & (myPhoneNumber & ",").PadRight(49, "?")

        myPacket += "IP0.0.0.0"

        ' The fixed parts total 97 characters, so this check passes only for a 7-character serial
        ' with firmware of at most four characters. Otherwise the empty string is returned.
        If myPacket.Length <> 104 Then
            Return ""
        End If

        myPacket += "*" & Protocol_Function.calcolachecksumString(myPacket) & "*"

        For Each r As Read_Dev_Row In dtRead.Rows
            StdPacket = ""
            myPacket += ">"
            ' The tag is written as stored, with no padding or trimming.
            StdPacket += r.TagCode
            StdPacket += ReadingDateXTermFormat(r.ReadDate)
            StdPacket += ModeAndTask(r.ReadType, r.Task)

            myPacket += StdPacket & Protocol_Function.calcolachecksumString(StdPacket)
        Next
        Return myPacket
    End Function

    ''' <summary>
    ''' Mode "I" is 001 and "O" is 010, in any case, and anything else is 000. A non-empty task
    ''' string goes through CInt into the top five bits, so "O" with "3" gives "00011010" = "1A".
    ''' </summary>
    Private Function ModeAndTask(modeReading As String, HasTask As String) As String
        Dim binTask As String
        Dim mode As String

        binTask = Convert.ToString(0, 2).PadLeft(5, "0"C)
        mode = Convert.ToString(0, 2).PadLeft(3, "0"C)

        ' I Ingresso, O Uscita

        ' 1 Incoming O Outgoing
        ' O No Task, 1 Bunker... 31 Task 


        If modeReading.ToUpper = "I" Then
            mode = Convert.ToString(1, 2).PadLeft(3, "0"C)
        ElseIf modeReading.ToUpper = "O" Then
            mode = Convert.ToString(2, 2).PadLeft(3, "0"C)
        Else
            mode = "000"
        End If

        If HasTask <> "" Then
            binTask = Convert.ToString(CInt(HasTask), 2).PadLeft(5, "0"C)
        End If
        Return Hex(Convert.ToInt32(binTask + mode, 2)).PadLeft(2, "0"C)

    End Function

    Private Function ReadingDateXTermFormat(d As Date) As String
        Dim myData(4) As String

        myData(0) = d.Day.ToString.Trim.PadLeft(2, "0")
        myData(1) = d.Month.ToString.Trim.PadLeft(2, "0")
        myData(2) = (d.Year Mod 1000).ToString.Trim.PadLeft(2, "0")
        myData(3) = d.Hour.ToString.Trim.PadLeft(2, "0").PadLeft(2, "0")
        myData(4) = d.Minute.ToString.Trim.PadLeft(2, "0").PadLeft(2, "0")

        Return String.Concat(myData)
    End Function


End Class
