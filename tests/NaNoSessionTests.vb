Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports clsNaNo.NaNoProtocol

''' <summary>TCP session, keep-alive, identity and clock jobs against the gateway stand-in.</summary>
<Collection("NaNo gateway")>
Public Class NaNoSessionTests
    Implements IClassFixture(Of GatewayFixture)

    ''' <summary>
    ''' One GatewayFixture per class comes through the constructor; each test connects and
    ''' disconnects on its own.
    ''' </summary>
    ReadOnly Gw As GatewayFixture

    Public Sub New(gw As GatewayFixture)
        Me.Gw = gw
    End Sub

    <Fact>
    Public Sub SessionListsTheGatewayDevicesAndCloses()
        Dim nano = Gw.Connect()
        Assert.True(nano.IsTCPIPConnected())
        ' The list holds the serial of each device behind the gateway, each ending with ";".
        ' Refreshing it gives the same two entries.
        Assert.Equal("NG00001;NN00002;", nano.TCPIPDeviceList)
        Assert.True(nano.TCPIPUpdateDeviceList())
        Assert.Equal("NG00001;NN00002;", nano.TCPIPDeviceList)
        ' Once disconnected, the connection check is False and refreshing the list fails.
        Assert.True(nano.NetworkDisconnect())
        Assert.False(nano.IsTCPIPConnected())
        Assert.False(nano.TCPIPUpdateDeviceList())
    End Sub

    <Fact>
    Public Sub KeepConnectionKeepsTheLinkUsable()
        Dim nano = Gw.Connect()
        ' The automatic flag is set before KeepConnection. The serial read afterwards proves the
        ' link still answers.
        nano.AutoKeepConnection = True
        Assert.True(nano.KeepConnection())
        Assert.Equal("NG00001", nano.GetSerialNo())
        nano.NetworkDisconnect()
    End Sub

    <Fact>
    Public Sub IdentityComesFromTheAddressedDevice()
        ' The connection addresses the second device, so DeviceSN and the serial read are both
        ' "NN00002".
        Dim nano = Gw.Connect("NN00002")
        Assert.Equal("NN00002", nano.DeviceSN)
        Assert.Equal("NN00002", nano.GetSerialNo())
        ' GetFw gives only the first two groups, "02.05", while DeviceFw keeps the full
        ' "02.05.510".
        Assert.Equal("02.05", nano.GetFw())
        Assert.Equal("02.05.510", nano.DeviceFw)
        ' Changing the destination on the open connection sends later commands to NG00001, so the
        ' type comes from that device.
        nano.TCPIPDestSerialNo = "NG00001"
        Assert.Equal("NG-GPS", nano.GetNaNoType())
        Assert.Equal("NG-GPS", nano.DeviceType)
        Assert.False(nano.IsBusy() OrElse nano.IsTxON() OrElse nano.IsRxON())
        nano.NetworkDisconnect()
        ' Disconnecting clears the cached firmware and type, so together they read as "".
        Assert.Equal("", nano.DeviceFw & nano.DeviceType)
    End Sub

    ''' <summary>
    ''' GetClock's OK/!! flag checks "dd/MM/yyyy HH:mm:ss" whatever the culture: this runs under
    ''' it-IT, the culture the code was written for, then under the month-first invariant culture.
    ''' </summary>
    <Fact>
    Public Sub SetClockThenGetClockGivesTheTimeSetRunningOn()
        ' The thread's culture is saved and restored in Finally, so later tests on this thread
        ' keep their own.
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            Dim nano = Gw.Connect()
            ' The day, month and two-digit year 15, 12, 26 read back as "15", "12", "2026"; hour 4
            ' and minute 51 read back as "04" and "51".
            Assert.True(nano.SetClock(15, 12, 26, 4, 51, 2, 2, "+01.00"))
            Dim fields = nano.GetClock().Split(","c)
            Assert.Equal({"15", "12", "2026", "04", "51"}, fields.Take(5))
            ' The clock keeps running after the set, so the seconds read back are 2 or more, up to
            ' a 30-second margin.
            Assert.InRange(CInt(fields(5)), 2, 30)
            Assert.Equal({"+01.00", "OK"}, fields.Skip(6))
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.EndsWith(",OK", nano.GetClock())
            nano.NetworkDisconnect()
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub NoHostNoListenerOrNoSuchDeviceFails()
        ' No host is set here, so the connection attempt fails.
        Dim nano As New NaNoProtocol With {.TCPIPMySerialNo = "CF00001", .TCPIPNetworkPort = Gw.Port}
        Assert.False(nano.NetworkConnect())
        ' Port 0 lets the system pick a free port. Stopping the listener at once leaves a port
        ' where nothing listens, so the connection is refused.
        Dim unused As New TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        nano.TCPIPNetworkPort = CType(unused.LocalEndpoint, IPEndPoint).Port
        unused.Stop()
        nano.TCPIPNetworkHost = "127.0.0.1"
        Assert.False(nano.NetworkConnect())
        Assert.False(nano.IsTCPIPConnected())

        ' The gateway does not hold NX00009, so nothing answers: after 1 s of silence, "ERROR".
        nano = Gw.Connect("NX00009")
        nano.TCPIPNetworkRxTimeOut = 1
        Assert.Equal("ERROR", nano.GetSerialNo())
        Assert.Equal("ERROR", nano.GetLastSingleGPSPosition())
        nano.NetworkDisconnect()
    End Sub
End Class
