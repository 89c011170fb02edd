Imports System.Globalization
Imports System.Windows.Forms
Imports clsNaNo.NaNoProtocol

''' <summary>
''' GPRS settings, GPS positions and backup events against the gateway stand-in (NG00001, firmware
''' 01.02.400). The device's memory (cipher setup, backup events, GPS log; see
''' stubs/NaNoGateway/Device.Gprs.vb) is filled with GD writes sent through SendCommand.
''' </summary>
<Collection("NaNo gateway")>
Public Class NaNoGprsTests
    Implements IClassFixture(Of GatewayFixture)

    ReadOnly Gw As GatewayFixture

    Public Sub New(gw As GatewayFixture)
        Me.Gw = gw
    End Sub

    Shared Sub Poke(nano As NaNoProtocol, address As String, hex As String)
        Assert.EndsWith("H:>*!", nano.SendCommand("*>GDH" & address & "," & (hex.Length \ 2).ToString("000000") & "," & hex))
    End Sub

    <Fact>
    Public Sub GprsScheduleSetThenGet()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetGPRSSettings("P2P", True, "250", True, "DAILY", "60", "08.30"))
        Assert.Equal("P2P,60,08:30,250,DAILY,", nano.GetGPRSSettings())
        ' Queued for SMS: True, and nothing reaches the device until the batch is sent.
        Assert.True(nano.SetGPRSSettings("P2P", False, "", True, "DAILY", "15", "10:00", True))
        Assert.Equal("P2P,60,08:30,250,DAILY,", nano.GetGPRSSettings())
        Assert.True(nano.SendSMSCommands())
        Assert.Equal("P2P,15,10:00,0,DAILY,", nano.GetGPRSSettings())
        Assert.True(nano.SetGPRSSettings("P2P", False, "", True, "DAILY", "", "10:00"))
        Assert.Equal("P2P,0,10:00,0,,,", nano.GetGPRSSettings())
        Assert.True(nano.SetGPRSSettings("P2P", False, "", True, "WEEKLY", "SU", "10:00"))
        Assert.Equal("P2P,0,10:00,0,WEEKLY,SU", nano.GetGPRSSettings())
        Assert.True(nano.SetGPRSSettings("P2P", False, "", True, "MONTHLY", "1st day of month", "10:00"))
        Assert.Equal("P2P,0,10:00,0,MONTHLY,1st day of month", nano.GetGPRSSettings())
        Assert.True(nano.SetGPRSSettings("MONITORING", False, "", False, "", "", ""))
        Assert.Equal("NO GPRS", nano.GetGPRSSettings())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub FailurePhoneIdAndReservedTagSetThenGet()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetGPRSFailurePhoneNoID(3))
        Assert.Equal(3, nano.GetGPRSFailurePhoneNoID())
        Assert.True(nano.SetGPRSFailurePhoneNoID(0))    ' sent as "EEEE"
        Assert.Equal(0, nano.GetGPRSFailurePhoneNoID())
        Assert.True(nano.SetGPRSReservedTag("1234"))
        Assert.Equal("FFFFFF1234", nano.GetGPRSReservedTag())
        Assert.True(nano.SetGPRSReservedTag("AB12CD34EF"))
        Assert.Equal("AB12CD34EF", nano.GetGPRSReservedTag())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub P2PParametersSetThenGet()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetGPRS_P2PModeParameters("internet", "apnuser", "apnpwd", "1.2.3.4", "5000", "5.6.7.8", "5001"))
        Assert.Equal("internet,apnuser,apnpwd,1.2.3.4,5000,5.6.7.8,5001", nano.GetGPRS_P2PModeParameters())
        ' Only the groups with a value are sent.
        Assert.True(nano.SetGPRS_P2PModeParameters("web.example", "", "secret", "", ""))
        Assert.Equal("web.example,,secret,1.2.3.4,5000,5.6.7.8,5001", nano.GetGPRS_P2PModeParameters())
        nano.NetworkDisconnect()
    End Sub

    ' Sets the FTP parameters; gives them in the order they come back, each with its NUL terminator.
    Shared Function SetFtp(nano As NaNoProtocol, ParamArray v As String()) As String
        Assert.True(nano.SetGPRS_FTPModeParameters(v(0), v(1), v(2), v(3), v(4), v(5), v(6)))
        Return String.Join(",", v.Select(Function(s) s & ChrW(0)))
    End Function

    ''' <summary>
    ''' The fields travel enciphered with the setup at 00000A; the device keeps them plain, so a new
    ''' setup changes the cipher but not the values. GetFw first: the firmware it caches is read.
    ''' </summary>
    <Fact>
    Public Sub FtpParametersSetThenGetThroughTheCipher()
        Dim nano = Gw.Connect()
        Assert.Equal("01.02", nano.GetFw())
        Poke(nano, "00000A", "00110D")
        Dim first = SetFtp(nano, "internet", "apnuser", "apnpwd", "ftp.example.com", "21", "ftpuser", "ftppwd")
        Assert.Equal(first, nano.GetGPRS_FTPModeParameters())
        Poke(nano, "00000A", "000A14")
        Assert.Equal(first, nano.GetGPRS_FTPModeParameters())
        Dim second = SetFtp(nano, "Web.Example", "u-2", "P@ss w", "10.0.0.9", "2121", "Other", "s3cr#t!")
        Assert.Equal(second, nano.GetGPRS_FTPModeParameters())
        nano.NetworkDisconnect()
    End Sub

    ' A GPS log record: both coordinates offset and in millionths of a degree, then Unix seconds.
    Shared Function Position(first As Double, second As Double, time As Long) As String
        Return CLng((first + 90) * 1000000).ToString("X8") & CLng((second + 180) * 1000000).ToString("X8") & time.ToString("X8")
    End Function

    Shared Function LocalTime(time As Long) As String
        Return DateTimeOffset.FromUnixTimeSeconds(time).LocalDateTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub LastGpsPositionIsTheNewestHeld()
        Dim nano = Gw.Connect()
        Poke(nano, "004FFE", "0002" & Position(10.5, 20.25, &H65A00000) & Position(45.123456, -9.654321, &H65A01234))
        Assert.Equal("45.123456,-9.654321," & LocalTime(&H65A01234) & ";", nano.GetLastSingleGPSPosition())
        Poke(nano, "004FFE", "0003")
        Poke(nano, "005018", Position(-33.5, 151.2, &H65A02000))
        Assert.Equal("-33.5,151.2," & LocalTime(&H65A02000) & ";", nano.GetLastGPSPositions(1))
        ' Out of 1-100, and more than one over TCP/IP: refused without asking the device.
        Assert.Equal("ERROR", nano.GetLastGPSPositions(0))
        Assert.Equal("NOT AVAILABLE", nano.GetLastGPSPositions(2))
        nano.NetworkDisconnect()
    End Sub

    ' A backup event record: code, Unix seconds.
    Shared Function BackupEvent(code As Integer, time As Long) As String
        Return code.ToString("X2") & time.ToString("X8")
    End Function

    Shared Function Row(code As Integer, time As Long) As String
        Return DateTimeOffset.FromUnixTimeSeconds(time).UtcDateTime.ToString("dd,MM,yy,HH,mm,ss", CultureInfo.InvariantCulture) &
            "  ,0x" & code.ToString("X2") & "," & If(code = 1, "test text", "") & ";"
    End Function

    ''' <summary>
    ''' The memory path reads the last 70 events (fewer: those held, then the ring's last records)
    ''' and gives them newest first; the BKP path gives every event in the device's order. The
    ''' descriptions come from lang_IT.INI beside the program; this test writes one for code 01.
    ''' </summary>
    <Fact>
    Public Sub BackupEventsFromMemoryAndFromBkp()
        Dim ini = Path.Combine(Application.StartupPath, "lang_IT.INI")
        File.WriteAllText(ini, "[TRANSLATIONS]" & vbCrLf & "@10001@=test text" & vbCrLf)
        Try
            Dim nano = Gw.Connect()
            Dim t0 = 1600000000L
            Poke(nano, "000B77", String.Concat(Enumerable.Range(0, 80).Select(Function(k) BackupEvent(k + 1, t0 + 3600 * k))))
            Poke(nano, "004FC9", BackupEvent(&HAA, t0 - 7200) & BackupEvent(&HBB, t0 - 3600))   ' the ring's last two
            Poke(nano, "000007", "0050")
            Dim held = Function(ks As IEnumerable(Of Integer)) String.Concat(ks.Select(Function(k) Row(k + 1, t0 + 3600 * k)))
            Assert.Equal(held(Enumerable.Range(10, 70).Reverse()), nano.GetBackUpEvents())
            Assert.Equal(held(Enumerable.Range(0, 80)), nano.GetBackUpEvents("5.5"))

            Poke(nano, "000007", "0003")
            Assert.Equal(held({2, 1, 0}) & Row(&HBB, t0 - 3600) & Row(&HAA, t0 - 7200) &
                         String.Concat(Enumerable.Repeat(Row(0, 0), 65)), nano.GetBackUpEvents("5.4"))
            Assert.Equal(held({0, 1, 2}), nano.GetBackUpEvents("5.50"))
            Assert.False(nano.IsBusy())
            nano.NetworkDisconnect()
        Finally
            File.Delete(ini)
        End Try
    End Sub
End Class
