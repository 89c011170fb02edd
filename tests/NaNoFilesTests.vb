Imports System.Windows.Forms
Imports clsNaNo.NaNoProtocol

''' <summary>Dump files, the COM-streaming log and configuration files against the gateway stand-in.</summary>
Public Class NaNoFilesTests
    Implements IClassFixture(Of GatewayFixture), IDisposable

    ReadOnly Gw As GatewayFixture
    ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "nanofiles_" & Guid.NewGuid().ToString("N"))

    Public Sub New(gw As GatewayFixture)
        Me.Gw = gw
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Hex pairs of the text enciphered with offset 17 and period 13, as the dump and legacy .cwt files hold it.</summary>
    Shared Function HexCripto(text As String) As String
        Return String.Concat(New LowLevel.Encryption().Cripto(text, 17, 13).Select(Function(c) Hex(Asc(c)).PadLeft(2, "0"c)))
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
End Class
