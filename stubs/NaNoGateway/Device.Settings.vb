' Device settings part of the gateway stand-in (Device.vb): reading mode, battery, display messages,
' language, daylight saving, date format, UTC/local time, reboot, apply, GSM radio, stored readings
' and the SMS command batch (Program.vb hands it to Sms). Each value starts from a plain default;
' the set commands store what they carry and the get commands answer from it.
Partial Public Class Device
    Shared ReadOnly LanguageNames As String() = {"ITALIAN", "ENGLISH", "FRENCH", "SPANISH", "LOCAL"}
    Public ReadingMode As String = "00"          ' LGM: <with messages 0|1><in/out 0|1>
    Public BatteryMv As Integer = 3950, BatteryBar As Integer = 80, BatteryMa As Integer = 120
    Public Charging As Boolean = True
    Public Usb As String = "04"                  ' 04 connected, 01 bad, 02 none
    Public Messages As String() = Enumerable.Repeat("", 30).ToArray()
    Public Language As Integer = 1               ' index in LanguageNames
    Public Dst As String = Nothing               ' the >CSL fields; Nothing = DST off
    Public DateFormat As String = "0"            ' UGF index
    Public TimeKind As String = "00"             ' ZTP: 00 UTC, 04 local
    Public Radio As String = "001"               ' YGG
    Public Readings As Integer = 42

    Function BatteryText() As String
        Return "BAT:OK; BATMV:" & BatteryMv & "; BAR:" & BatteryBar & "; CHRG:" & If(Charging, 1, 0) &
            "; 0; 0; IBATMA:" & BatteryMa & "; USB:" & Usb
    End Function

    ' ">SCS" + 30 slots of 18 chars, TAB-padded, + 18 TABs.
    Function SetMessages(value As String) As String
        For i = 0 To 29
            Messages(i) = Mid(value, 1 + 18 * i, 18).TrimEnd(ControlChars.Tab)
        Next
        Return "SCS:>"
    End Function

    ' "ON time: HH:MM Wday:d Month:MM of week w Offset:qq" CRLF "OFF time: …" from the >CSL fields
    ' HHMM d MM w qq HHMM d MM w 00 (qq: the shift in quarter hours).
    Function DstText() As String
        If Dst Is Nothing Then Return "CSL:ON time: OFF" & vbCrLf & "OFF time: OFF"
        Return "CSL:ON time: " & DstTime(Dst) & " Offset:" & Mid(Dst, 9, 2) & vbCrLf &
            "OFF time: " & DstTime(Mid(Dst, 11))
    End Function

    Shared Function DstTime(f As String) As String
        Return Mid(f, 1, 2) & ":" & Mid(f, 3, 2) & " Wday:" & Mid(f, 5, 1) & " Month:" & Mid(f, 6, 2) &
            " of week " & Mid(f, 8, 1)
    End Function

    ' The batch body "C<k1><k2><cipher>": the protocol's cipher with offset Asc(k1) and period
    ' Asc(k2) (LowLevel's Encryption holds the same tables), giving "<serial>M?<cmd>?<cmd>?". Each
    ' command ("*=APL") goes through Answer as if it had come in a frame; the replies go nowhere.
    Public Sub Sms(body As String)
        Dim plain = Cipher(body.Substring(3), Asc(body(1)), Asc(body(2)), True)
        For Each cmd As String In plain.Substring(plain.IndexOf("M"c) + 1).Split("?"c)
            If cmd.StartsWith("*") Then Frame(cmd.Substring(1))
        Next
    End Sub
End Class
