Imports clsNaNo.NaNoProtocol

''' <summary>
''' Phone books, SIM number, alert settings and texts, acoustic profile, display message and raw
''' commands over TCP/IP against the gateway stand-in: each set is read back through its get.
''' </summary>
<Collection("NaNo gateway")>
Public Class NaNoPhoneBookTests
    Implements IClassFixture(Of GatewayFixture)

    ''' <summary>
    ''' xUnit builds one GatewayFixture for this class and hands it to the constructor; each test
    ''' opens its own connection through it and closes that connection at the end.
    ''' </summary>
    ReadOnly Gw As GatewayFixture

    Public Sub New(gw As GatewayFixture)
        Me.Gw = gw
    End Sub

    ''' <summary>Positions 1-9 only: 10 is refused by the driver (get) and by the device (set).</summary>
    <Fact>
    Public Sub NaNoPhoneBookNumbersAreWrittenAndReadByPosition()
        Dim nano = Gw.Connect()
        ' The two setters write positions 3 and 7, and both are read back through
        ' GetNaNoPhoneBook, so both setters write the same book that this getter reads.
        Assert.True(nano.SetWTPhoneBookTCP("+393331234567", 3))
        Assert.True(nano.SetNaNoPhoneBookItem("0612345678", 7))
        Assert.Equal("+393331234567", nano.GetNaNoPhoneBook(3))
        Assert.Equal("0612345678", nano.GetNaNoPhoneBook(7))
        Assert.Equal("ERROR", nano.GetNaNoPhoneBook(10))
        Assert.False(nano.SetNaNoPhoneBookItem("0612345678", 10))
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub SIMNumberIsWrittenAndRead()
        Dim nano = Gw.Connect()
        ' An international number with "+" and a national one are both written, and each must read
        ' back unchanged.
        For Each number In {"+393331234567", "0612345678"}
            Assert.True(nano.SetNaNoSIMNumber(number))
            Assert.Equal(number, nano.GetNaNoSIMNumber())
        Next
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub SIMPhoneBookIsNotAvailableAndLeavesTheDriverUsable()
        Dim nano = Gw.Connect()
        ' None of the SIM phone book calls reaches a result. The busy check and the serial read
        ' afterwards show that the failed calls leave no flag set and that a later command still
        ' goes through.
        Assert.Equal("NOT AVAILABLE", nano.GetSIMPhoneBook())
        Assert.False(nano.AddSIMPhoneBookItem("+393331234567", "Office"))
        Assert.False(nano.EditSIMPhoneBookItem("1", "+393331234567", "Office"))
        Assert.False(nano.DeleteSIMPhoneBookItem("1"))
        Assert.False(nano.IsBusy())
        Assert.Equal("NG00001", nano.GetSerialNo())
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>No retries travel as 255 and read back as 0.</summary>
    <Fact>
    Public Sub RingsBeforeNextNumberAndAlertRetriesAreWrittenAndRead()
        Dim nano = Gw.Connect()
        ' Running 0 after 5 means the 0 read back must come from the write, not from a value
        ' already held by the device.
        For Each n In {5, 0}
            Assert.True(nano.SetRingsBeforeNextNo(n))
            Assert.Equal(CStr(n), nano.GetRingsBeforeNextNo())
            Assert.True(nano.SetAlertsRetriesNo(n))
            Assert.Equal(CStr(n), nano.GetAlertsRetriesNo())
        Next
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub SMSAlertModeAndBatteryTextAreWrittenAndRead()
        Dim nano = Gw.Connect()
        ' Server mode reads back with its two text-mode fields empty, giving "SERVERMODE,,". Text
        ' mode fills both fields, one with the link choice and one with the last points choice.
        Assert.True(nano.SetSMSAlertsSettings(True, False, False))
        Assert.Equal("SERVERMODE,,", nano.GetSMSAlertsSettings())
        Assert.True(nano.SetSMSAlertsSettings(False, True, False))
        Assert.Equal("TEXTMODE,WITH GOOGLE LINK,NO LAST POINTS", nano.GetSMSAlertsSettings())
        For Each message In {"Battery low", "Charge the NaNo now"}
            Assert.True(nano.SetSMSAlertsText(message))
            Assert.Equal(message, nano.GetSMSAlertsText())
        Next
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub BatteryAlertFlagsAndPhoneIdsAreWrittenAndRead()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetBatteryAlertSettings(True, False))
        Assert.Equal("SMS LOW BATTERY ALERT ON,GPRS LOW BATTERY ALERT OFF", nano.GetBatteryAlertSettings())
        Assert.True(nano.SetBatteryAlertSettings(False, True))
        Assert.Equal("SMS LOW BATTERY ALERT OFF,GPRS LOW BATTERY ALERT ON", nano.GetBatteryAlertSettings())
        ' Each of the four slots is nonzero in one call and 0 in the other. This checks that every
        ' id is both set and cleared in its own place: first 2,0,0,5, then 0,3,1,0.
        Assert.True(nano.SetBatteryAlertSMSPhoneNoID(2, 0, 0, 5))
        Assert.Equal("2,0,0,5", nano.GetBatteryAlertSMSPhoneNoID())
        Assert.True(nano.SetBatteryAlertSMSPhoneNoID(0, 3, 1, 0))
        Assert.Equal("0,3,1,0", nano.GetBatteryAlertSMSPhoneNoID())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub AcousticSignalsProfileIsWrittenAndRead()
        Dim nano = Gw.Connect()
        ' "L" then "H": the second read shows the change, not the earlier value.
        For Each profile In {"L", "H"}
            Assert.True(nano.SetAcousticSignalsProfile(profile))
            Assert.Equal(profile, nano.GetAcousticSignalsProfile())
        Next
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub DisplayMessageIsAcknowledged()
        Dim nano = Gw.Connect()
        ' This setter returns the device's reply as a string rather than a Boolean.
        Assert.Equal("OK", nano.SetDisplayMessage("Gate 3 open"))
        nano.NetworkDisconnect()
    End Sub

    ''' <summary>
    ''' SendCommand frames the command and drops the reply's first char; ServiceCommand sends its
    ''' line raw (here a whole addressed frame) and drops the first char and the "*!" + CRLF.
    ''' </summary>
    <Fact>
    Public Sub RawCommandsReachTheDevice()
        Dim nano = Gw.Connect()
        Assert.True(nano.SetRingsBeforeNextNo(4))
        ' The 4 written just above comes back as the two-digit "04" after "TV:". The reply keeps
        ' its "*!" ending.
        Assert.Equal("TV:04*!", nano.SendCommand("*<TTV"))
        Dim response As String = ""
        ' The reply keeps the addressed serial and the command in front of the value. The same
        ' "04" therefore follows "*SNGNG00001TTV:".
        Assert.True(nano.ServiceCommand("C*SNGNG00001*<TTV*!", response))
        Assert.Equal("*SNGNG00001TTV:04", response)
        nano.NetworkDisconnect()
    End Sub
End Class
