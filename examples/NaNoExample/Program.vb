' Example: connects NaNoProtocol over TCP/IP through a gateway and prints what one device reports.
' Usage: NaNoExample.exe <host> <port> <own serial> <device serial>
Module Program
    Sub Main(args As String())
        Dim nano As New NaNoProtocol()
        nano.TCPIPNetworkHost = args(0)
        nano.TCPIPNetworkPort = CInt(args(1))
        nano.TCPIPMySerialNo = args(2)
        nano.TCPIPDestSerialNo = args(3)
        If Not nano.NetworkConnect() Then
            Console.WriteLine("No connection to " & args(0) & ":" & args(1))
            Environment.Exit(1)
        End If
        Console.WriteLine("Devices:  " & nano.TCPIPDeviceList)
        Console.WriteLine("Serial:   " & nano.GetSerialNo())
        Console.WriteLine("Firmware: " & nano.GetFw())
        Console.WriteLine("Clock:    " & nano.GetClock())
        nano.NetworkDisconnect()
    End Sub
End Module
