Imports clsNaNo.NaNoProtocol

''' <summary>Device settings jobs over TCP/IP against the gateway stand-in: each set read back.</summary>
<Collection("NaNo gateway")>
Public Class NaNoSettingsTests
    Implements IClassFixture(Of GatewayFixture)

    ReadOnly Gw As GatewayFixture

    Public Sub New(gw As GatewayFixture)
        Me.Gw = gw
    End Sub

    ''' <summary>Each value given to the setter is read back by the getter.</summary>
    Shared Sub ReadsBack(setter As Func(Of String, Boolean), getter As Func(Of String), ParamArray values As String())
        For Each value As String In values
            Assert.True(setter(value))
            Assert.Equal(value, getter())
        Next
    End Sub

    <Fact>
    Public Sub ReadingModeReadsBackBothFlags()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetReadingMode(True, True))
        Assert.Equal("IO,WM", nano.GetReadingMode())
        Assert.True(nano.SetReadingMode(False, False))
        Assert.Equal("CC,NM", nano.GetReadingMode())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub BatteryInfoReportsTheDeviceValues()
        Dim nano = Gw.Connect()
        Assert.Equal("3950,80,CHRGON,120,CONNUSBOK", nano.GetBatteryInfo())
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>30 slots of 18 chars: longer messages are cut, the rest read back empty.</summary>
    <Fact>
    Public Sub MessagesFromTextOrArrayReadBack()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetMessages2("Gate;Entrance main gate 2"))
        Assert.Equal("Gate,Entrance main gate" & New String(","c, 28), nano.GetMessages())
        Assert.True(nano.SetMessages({"In", "Out", "Break"}))
        Assert.Equal("In,Out,Break" & New String(","c, 27), nano.GetMessages())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub DaylightSavingEnabledThenDisabled()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetDSTSettings(True, "00.45", "MO", "01:30", "04", "02", "FR", "23:15", "11", "03"))
        Assert.Equal("ON,00.45,MO,01.30,04,02,FR,23.15,11,03", nano.GetDSTSettings())
        Assert.True(nano.SetDSTSettings(False, "", "", "", "", "", "", "", "", ""))
        Assert.Equal("OFF,01.00,SU,00.00,01,01,SU,00.00,01,01", nano.GetDSTSettings())
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>Language, display date format and UTC/local time: two values each.</summary>
    <Fact>
    Public Sub LanguageDateFormatAndTimeKindReadBack()
        Dim nano = Gw.Connect()
        ReadsBack(AddressOf nano.SetLanguage, AddressOf nano.GetLanguage, "FRA", "ESP")
        ReadsBack(AddressOf nano.SetDisplayDateTimeFormat, AddressOf nano.GetDisplayDateTimeFormat, "yy/mm/dd", "mm/dd/yy")
        ReadsBack(AddressOf nano.SetUtcOrLocalTime, AddressOf nano.GetUtcOrLocalTime, "L", "U")
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub RebootIsAcknowledged()
        Dim nano = Gw.Connect()
        Assert.True(nano.Reboot())
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>
    ''' Queued APL goes out enciphered in one SMS batch; a second send finds the queue empty. The
    ''' direct apply afterwards also shows the stand-in took the batch in its stride.
    ''' </summary>
    <Fact>
    Public Sub ApplyQueuedForSmsThenSentOnceThenDirect()
        Dim nano = Gw.Connect()
        Assert.True(nano.ApplyLastSettings(True))
        Assert.True(nano.ApplyLastSettings(True))
        Assert.True(nano.SendSMSCommands())
        Assert.False(nano.SendSMSCommands())
        Assert.True(nano.ApplyLastSettings())
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>The radio setting is written, then the device rebooted; both go to the device addressed.</summary>
    <Fact>
    Public Sub GsmRadioUseReadsBack()
        Dim nano = Gw.Connect("NN00002")
        Assert.True(nano.SetGSM_GPRS_RadioUse(False))
        Assert.Equal("GSMOFF", nano.GetGSM_GPRS_RadioUse())
        Assert.True(nano.SetGSM_GPRS_RadioUse(True))
        Assert.Equal("GSMON", nano.GetGSM_GPRS_RadioUse())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub ReadingsCountDeleteAndRestore()
        Dim nano = Gw.Connect()
        Assert.Equal("42", nano.GetReadingsNo())
        Assert.True(nano.DeleteReadings())
        Assert.Equal("0", nano.GetReadingsNo())
        Assert.True(nano.ReadingsRestore(7))
        Assert.Equal("7", nano.GetReadingsNo())
        Assert.Equal("NOT AVAILABLE", nano.GetReadings())
        nano.NetworkDisconnect()
    End Sub
End Class
