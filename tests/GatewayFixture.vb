Imports System.Diagnostics
Imports clsNaNo.NaNoProtocol

''' <summary>
''' Starts the gateway stand-in (stubs/NaNoGateway, built with the tests and copied beside them) on
''' a free loopback port and ends it on Dispose. A test class takes its own through
''' IClassFixture(Of GatewayFixture), so classes that xunit runs in parallel never share devices.
''' Default devices: NG00001 (firmware 01.02.400) and NN00002 (02.05.510); a class needing others
''' derives a fixture whose parameterless constructor calls MyBase.New("NG00001@05.50.560", ...).
''' Gateway test classes also join the collection "NaNo gateway", so they run one after another:
''' the driver's waits spin on DoEvents, and two such classes at once starved the other tests'
''' sockets (SocketTests' connect timed out).
''' </summary>
Public Class GatewayFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    ReadOnly Gateway As Process

    Public Sub New()
        Me.New("NG00001", "NN00002@02.05.510")
    End Sub

    Protected Sub New(ParamArray devices As String())
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NaNoGateway.exe")
        Gateway = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 0 " & String.Join(" ", devices)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line = Gateway.StandardOutput.ReadLine()   ' "... listening on 127.0.0.1:<port>"
        Port = CInt(line.Substring(line.LastIndexOf(":"c) + 1))
    End Sub

    ''' <summary>A NaNoProtocol connected through the stand-in, addressed to the device given.</summary>
    Public Function Connect(Optional device As String = "NG00001") As NaNoProtocol
        Dim nano As New NaNoProtocol With {.TCPIPNetworkHost = "127.0.0.1", .TCPIPNetworkPort = Port,
                                           .TCPIPMySerialNo = "CF00001", .TCPIPDestSerialNo = device}
        Assert.True(nano.NetworkConnect())
        Return nano
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Gateway.Kill()
        Gateway.Dispose()
    End Sub
End Class
