Imports System.Windows.Forms
Imports clsNaNo.NaNoProtocol

''' <summary>Dump files, the COM-streaming log and configuration files against the gateway stand-in.</summary>
<Collection("NaNo gateway")>
Public Class NaNoFilesTests
    Implements IClassFixture(Of FilesGatewayFixture), IDisposable

    Const P2P = "internet,apnuser,apnpwd,10.0.0.1,5000,10.0.0.2,5001"
    ReadOnly Gw As GatewayFixture
    ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "nanofiles_" & Guid.NewGuid().ToString("N"))

    Public Sub New(gw As FilesGatewayFixture)
        Me.Gw = gw
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Hex pairs of the text, enciphered with offset 17 and period 13 as the dump and legacy .cwt files hold it unless told not to.</summary>
    Shared Function HexCripto(text As String, Optional encipher As Boolean = True) As String
        If encipher Then text = New LowLevel.Encryption().Cripto(text, 17, 13)
        Return String.Concat(text.Select(Function(c) Hex(Asc(c)).PadLeft(2, "0"c)))
    End Function

    ''' <summary>
    ''' A short event tail is completed through TrString from lang_EN.INI beside the program
    ''' (Application.StartupPath, here the test host's folder): the test puts its own file there
    ''' for the call and restores whatever was there.
    ''' </summary>
    <Fact>
    Public Sub OpenDumpFileWritesTheDecipheredEventLines()
        Dim events = {"00001: 15/12/26 04.51.02   >>> 0x1A - event 1A", "00002: 15/12/26 04.52.10   >>> 0x1B - "}
        Dim border = "~" & New String("*"c, 50)
        Dim dump = Path.Combine(Dir, "backup.DUM")
        File.WriteAllLines(dump, {border, "~* Source: NG00001", border, "000000,0102;", border,
                                  "~* Len: 13", border, HexCripto(events(0)), HexCripto(events(1))})
        Dim ini = Path.Combine(Application.StartupPath, "lang_EN.INI")
        Dim saved = If(File.Exists(ini), File.ReadAllBytes(ini), Nothing)
        Dim nano As New NaNoProtocol()
        Try
            File.WriteAllText(ini, "[TRANSLATIONS]" & vbCrLf & "MaxIDUsed=10027" & vbCrLf & "@10027@=event 1B" & vbCrLf)
            Assert.Equal("OK", nano.OpenDumpFile(dump, Path.Combine(Dir, "events")))
        Finally
            If saved Is Nothing Then File.Delete(ini) Else File.WriteAllBytes(ini, saved)
        End Try
        Assert.Equal({events(0), events(1) & "event 1B"}, File.ReadAllLines(Path.Combine(Dir, "events.txt")))

        Assert.Null(nano.OpenDumpFile(Path.Combine(Dir, "events.txt"), Path.Combine(Dir, "other")))
        Assert.False(File.Exists(Path.Combine(Dir, "other.txt")))

        ' The dump is taken over serial only; the flags say no dump is running.
        nano = Gw.Connect()
        Assert.Equal("NOT AVAILABLE", nano.MakeDumpFile(Path.Combine(Dir, "made")))
        Assert.False(File.Exists(Path.Combine(Dir, "made.dum")))
        Assert.False(nano.IsMakingDump())
        Assert.True(nano.StopTheDump())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub StreamingLogsWhatIsSentOverTcpWithHexAndDirection()
        Dim nano = Gw.Connect()
        Assert.Equal("NG00001", nano.GetSerialNo())
        Assert.Empty(nano.SerialCOMStreaming)
        nano.UseSerialCOMStreaming = True
        Assert.Equal("NG00001", nano.GetSerialNo())
        ' Raw bytes, no CRLF: the last thing sent on this link.
        Assert.True(nano.SendCOMStreaming("RAWCMD"))
        Assert.Equal("C*SNGNG00001*<MTL*!" & vbCrLf & "| 43 2A 53 4E 47 4E 47 30 30 30 30 31 2A 3C 4D 54 4C 2A 21 0D 0A" & vbCrLf & "|1;" &
                     "RAWCMD| 52 41 57 43 4D 44|1;", nano.SerialCOMStreamingTxt("|", ";"))
        Assert.Equal(clsNaNo.clsSerialCOMStreamingSingleValue.eVerso.Tx, nano.SerialCOMStreaming(1).Verso)
        nano.ClearSerialCOMStreaming()
        Assert.Empty(nano.SerialCOMStreaming)
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>
    ''' A legacy text .cwt for a device of the type given and firmware 500 or above: 5 memory blocks
    ''' (00002B holds the time-zone index 15 that the clock is set with), the GPRS fields (names 50,
    ''' user and password 20, ports 4+2 chars, each enciphered on its own), 3 messages and the battery
    ''' SMS text (040034).
    ''' </summary>
    Shared Function LegacyCwt(type As String) As String()
        Dim gprs = {("internet", 50), ("apnuser", 20), ("apnpwd", 20), ("10.0.0.1", 50), ("5000", 6), ("10.0.0.2", 50), ("5001", 6)}
        Return {"~* CHECKSUM: " & HexCripto(type) & " *", "~* FW: 510 *",
                "00000E,0102;", "000020,0304;", "00002B,0F;", "000156,0506;", "000200,0708;",
                "040000," & String.Concat(gprs.Select(Function(f) HexCripto(f.Item1.PadRight(f.Item2, """"c)))) & ";",
                "040001," & HexCripto("Gate", False) & ";", "040002," & HexCripto("Lunch", False) & ";",
                "040003," & HexCripto("Exit", False) & ";", "040034," & HexCripto("battery low", False) & ";"}
    End Function

    Shared Sub AssertTheDeviceHoldsTheFile(nano As NaNoProtocol)
        Assert.Equal(P2P, nano.GetGPRS_P2PModeParameters())
        Assert.Equal("battery low", nano.GetSMSAlertsText())
        Assert.Equal({"Gate", "Lunch", "Exit"}, nano.GetMessages().Split(","c).Where(Function(m) m <> ""))
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>
    ''' The XML file's memory blocks (NG: 00000E-00008B and 000156-00026E) go through the gateway too:
    ''' a file made of the device brings its memory back.
    ''' </summary>
    <Fact>
    Public Sub XmlCwtLoadedToAndMadeFromTheDevice()
        Dim nano = Gw.Connect()
        Assert.Equal("NG00001", nano.DeviceSN)
        Assert.Equal("01.02", nano.GetFw())
        Assert.Equal("NG-GPS", nano.GetNaNoType())
        Dim cwt = Path.Combine(Dir, "config.cwt")
        Dim block1 = String.Concat(Enumerable.Range(0, 126).Select(Function(k) k.ToString("X2")))
        Call New CwtReaderWriter().Write(cwt, "NG00009", "01.07.400", "NG-GPS", block1, New String("0"c, 562), P2P, "battery low", "Gate,Lunch,Exit")
        Assert.True(nano.LoadConfigFile(cwt))
        Assert.Equal("DH:" & block1.Substring(0, 8) & "<*!", nano.SendCommand("*<GDH00000E,000004"))

        Dim made = Path.Combine(Dir, "made.cwt")
        Assert.True(nano.MakeConfigFile(made))
        NaNoGprsTests.Poke(nano, "00000E", "FFFFFFFF")
        Assert.True(nano.LoadConfigFile(made))
        Assert.Equal("DH:" & block1.Substring(0, 8) & "<*!", nano.SendCommand("*<GDH00000E,000004"))
        AssertTheDeviceHoldsTheFile(nano)
    End Sub

    <Fact>
    Public Sub LoadConfigFileOfALegacyTextCwtSendsItsPartsToTheDevice()
        Dim nano = Gw.Connect("NG00003")
        Assert.Equal("NG-GPS", nano.GetNaNoType())
        Dim cwt = Path.Combine(Dir, "legacy.cwt")
        File.WriteAllLines(cwt, LegacyCwt("NG-GPS"))
        Assert.True(nano.LoadConfigFile(cwt))
        AssertTheDeviceHoldsTheFile(nano)
    End Sub

    <Fact>
    Public Sub LoadConfigFileRefusesAFileForAnotherDeviceModel()
        Dim nano = Gw.Connect("NG00003")
        Assert.Equal("NG00003", nano.DeviceSN)
        Assert.Equal("NG-GPS", nano.GetNaNoType())
        Dim cwt = Path.Combine(Dir, "nn.cwt")
        Call New CwtReaderWriter().Write(cwt, "NN00009", "01.02.510", "NN", "", "", "", "", "")
        Assert.Equal("Different device model !!", Assert.Throws(Of Exception)(Function() nano.LoadConfigFile(cwt)).Message)
        File.WriteAllLines(cwt, LegacyCwt("NN"))
        Assert.False(nano.LoadConfigFile(cwt))
        nano.NetworkDisconnect()
    End Sub
End Class

''' <summary>NG00001 (firmware 400) and NG00003 (firmware 510: the legacy .cwt format differs below and above 500).</summary>
Public Class FilesGatewayFixture
    Inherits GatewayFixture

    Public Sub New()
        MyBase.New("NG00001", "NG00003@01.02.510")
    End Sub
End Class
