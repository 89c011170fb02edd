' One NaNo device held by the gateway stand-in (Program.vb). Its state lives in memory, starting
' from plain defaults, and every reply is computed from that state and the request.
'
' Adding commands: each area keeps its handlers in its own partial file (Device.<Area>.vb) and adds
' one Case line per command to Answer below. The key is the command's first four characters,
' direction included ("<ORG" get, ">ORG" set, "=VER" action); the handler receives the whole
' command as sent after the envelope (e.g. ">ORG070408122241115") and returns the reply text that
' follows the envelope, tag included: "ORG:>" for an ack, "MTL:" & Serial & "#" for a value ("#"
' being the filler char the parsers drop before "*!"), or Nothing for no reply. Frame adds the
' "C*SNG<serial>" envelope and the closing "*!"; a handler that throws on a malformed command makes
' the device stay silent.
Imports System.Globalization

Partial Public Class Device
    Public Const DefaultFirmware As String = "01.02.400"
    Public ReadOnly Serial As String
    Public ReadOnly Firmware As String   ' "aa.bb.nnn": the number after the 2nd dot is the version
    Public Type As String                ' answered to SETWT
    Public Memory(&H2FFFF) As Byte       ' plain memory, for the GD reads and writes
    Public ClockOffset As TimeSpan       ' device clock = Now + ClockOffset
    Public WeekDayOffset As Integer      ' week day (0-6) = the clock's DayOfWeek + this, mod 7
    Public Zone As Integer = 15          ' index in the driver's time-zone table; 15 = GMT

    Public Sub New(serial As String, firmware As String)
        Me.Serial = serial
        Me.Firmware = firmware
        Type = If(serial.StartsWith("NG"), "NG-GPS", "NN")
    End Sub

    Public Function Frame(command As String) As String
        SyncLock Me
            Try
                Dim reply = Answer(command)
                Return If(reply Is Nothing, Nothing, "C*SNG" & Serial & reply & "*!")
            Catch ex As Exception
                Return Nothing
            End Try
        End SyncLock
    End Function

    Function Answer(command As String) As String
        Select Case Left(command, 4)
            Case "=VER" : Return "VER:" & Firmware & " -> drv"
            Case "<MTL" : Return "MTL:" & Serial & "#"
            Case "<SET" : Return Type & ":"
            Case "<ORG" : Return "ORG:" & ClockText() & "#"
            Case ">ORG" : Return SetClock(Mid(command, 5))
            Case "=phn", "=PHN" : Return PhoneBookCommand(command)
            Case "<MSI", ">MSI" : Return SIMNumberCommand(command)
            Case "<TTV", ">TTV", "<HMT", ">HMT", "<AST", ">AST", "<AAL", ">AAL", "<KFB", ">KFB",
                 "<EXT", ">EXT", "<VRS", ">VRS", "<VRA", ">VRA" : Return AlertSettingCommand(command)
            Case "=MID" : Return DisplayMessageCommand(command)
            Case "<GDH" : Return ReadMemory(command)
            Case ">GDH" : Return WriteMemory(command)
            Case "<BKP" : Return BackupEvents()
            Case "<DRZ" : Return Positions(command)
            Case "<CGP" : Return "CGP:" & Gprs
            Case ">CGP" : Return Keep(Gprs, Mid(command, 5), "CGP")
            Case "<KFS" : Return "KFSS:" & PhoneId
            Case ">KFS" : Return Keep(PhoneId, Mid(command, 6), "KFSS")
            Case "<NTG" : Return "NTG:" & ReservedTag
            Case ">NTG" : Return Keep(ReservedTag, Mid(command, 5), "NTG")
            Case "<IGP" : Return GetIgp(command)
            Case ">IGP" : Return SetIgp(command)
            Case "<LGM" : Return "LGM:" & ReadingMode & "#"
            Case ">LGM" : Return Keep(ReadingMode, Mid(command, 5, 2), "LGM")
            Case "=BTR" : Return BatteryText()
            Case "<SCS" : Return "SCS:" & String.Join(vbTab, Messages) & "#"
            Case ">SCS" : Return SetMessages(Mid(command, 5))
            Case "<IDM" : Return "IDM:" & LanguageNames(Language) & "#"
            Case ">IDM" : Language = CInt(Mid(command, 5)) : Return "IDM:>"
            Case "<CSL" : Return DstText()
            Case ">CSL" : Return Keep(Dst, Mid(command, 5), "CSL")
            Case "=CSL" : Dst = Nothing : Return "CSL:="
            Case "<UGF" : Return "UGF:" & DateFormat & "#"
            Case ">UGF" : Return Keep(DateFormat, Mid(command, 5), "UGF")
            Case "<ZTP" : Return "ZTP:" & TimeKind & "#"
            Case ">ZTP" : Return Keep(TimeKind, Mid(command, 5, 2), "ZTP")
            Case "=REB" : Return "REBOOT:System="
            Case "=APL" : Return "APL:OK"
            Case "<YGG" : Return "YGG:" & Radio
            Case ">YGG" : Return Keep(Radio, Mid(command, 5, 3), "YGG")
            Case "=NLT" : Return "NLT:" & Readings.ToString("00000") & "#"
            Case "=LTR" : Readings = 0 : Return "LTR: Reading deleted"
            Case "=RCR" : Readings = CInt(Mid(command, 5, 6)) : Return "RC:="
            Case "<GDD" : Return ReadMemoryDecimal(command)
        End Select
        Return Nothing
    End Function

    ' "DD/MM/YY   HH:NN:SS      W     FF", the columns the driver reads.
    Function ClockText() As String
        Dim t = Now + ClockOffset
        Return t.ToString("dd/MM/yy   HH:mm:ss      ", CultureInfo.InvariantCulture) &
            (CInt(t.DayOfWeek) + WeekDayOffset) Mod 7 & "     " & Zone.ToString("00")
    End Function

    ' "DDMMYYHHNNSS" & W (unpadded) & "FF"; the clock runs on from the time set.
    Function SetClock(value As String) As String
        Dim t As New DateTime(2000 + CInt(Mid(value, 5, 2)), CInt(Mid(value, 3, 2)), CInt(Mid(value, 1, 2)),
                              CInt(Mid(value, 7, 2)), CInt(Mid(value, 9, 2)), CInt(Mid(value, 11, 2)))
        ClockOffset = t - Now
        WeekDayOffset = (CInt(Mid(value, 13, value.Length - 14)) - CInt(t.DayOfWeek) + 7) Mod 7
        Zone = CInt(Right(value, 2))
        Return "ORG:>"
    End Function
End Class
