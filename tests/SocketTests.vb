Imports LowLevel

' Socket_Management delivers packets to the ReadingsServer stand-in (stubs/ReadingsServer), started
' here on a free loopback port. Alone: start allows 2 s to connect, which a thread pool busy with the
' other classes' waits can overrun.
<Collection("Alone")>
Public Class SocketTests
    ''' <summary>
    ''' Starts ReadingsServer.exe under mono with port 0 and the protocol name. It then reads the
    ''' server's first output line and returns through port the number after the last ":". The call
    ''' waits until the server has written that line.
    ''' </summary>
    Private Shared Function StartServer(protocol As String, ByRef port As Integer) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReadingsServer.exe")
        ' Redirecting standard output requires UseShellExecute to be False.
        Dim server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 0 " & protocol) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim firstLine = server.StandardOutput.ReadLine()
        port = CInt(firstLine.Substring(firstLine.LastIndexOf(":") + 1))
        Return server
    End Function

    <Fact>
    Public Sub StandardPacketsAreAcknowledgedOnlyWithTheRightChecksum()
        Dim port As Integer
        Dim server = StartServer("standard", port)
        Try
            ' An empty host cannot be reached, so start returns False.
            Assert.False(New Socket_Management("", port, enumProtocol.standard).start())
            ' A free port is taken and released at once, so connecting to it is refused.
            Dim unused As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            unused.Start()
            Dim refusing = CType(unused.LocalEndpoint, Net.IPEndPoint).Port
            unused.Stop()
            Assert.False(New Socket_Management("127.0.0.1", refusing, enumProtocol.standard).start())

            Dim sock As New Socket_Management("127.0.0.1", port, enumProtocol.standard)
            Assert.True(sock.start())
            Dim std As New Protocol_Standard()
            Dim header = std.BuildHeader(New Protocol_Standard_Header With {.SerialNumber = "NG00001"})
            ' Each Send returns True only when the server acknowledges the packet.
            Assert.True(sock.Send(header))
            Assert.True(sock.Send(std.BuildData(enumSTDProt_PacketType.WithoutGPS, enumSTDProt_DataType.Alive, New Protocol_Standard_Data With {.TagCode = "99002256DE", .DateEvent = Date.UtcNow})))
            ' Replacing the first character changes the packet but keeps its checksum, so the
            ' server does not acknowledge it.
            Assert.False(sock.Send("M" & header.Substring(1)))
            sock.closeSocket()
        Finally
            ' The server is killed in Finally, so the process does not outlive a failed assertion.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub TwoXAndXtermPacketsAreAcknowledgedOnlyWithTheRightChecksums()
        Dim port As Integer
        Dim server = StartServer("other", port)
        Try
            Dim sock As New Socket_Management("127.0.0.1", port, enumProtocol.other)
            Assert.True(sock.start())
            Dim reading = Function(tag As String) New Protocol_2x_Data With {.TagCode = tag, .DateEvent = Date.Now, .ReadingType = enumSTDProt_ReadingType.Uscita, .Task = 2}
            Dim packet = New Protocol_2x().BuildPacket("NG00001", enum2xProt_DataType.Reading, 5, False, False, "3331234567", "127.0.0.1", reading("2256DE"), New List(Of Protocol_2x_Data) From {reading("2256DF")})
            Assert.True(sock.Send(packet))
            Dim dt As New Read_Dev_Table()
            ' Each record separated by ";" becomes one row of dt; the two rows then go out in a
            ' single XTERM packet.
            Call New Read_Dev_Manager_XTERM().LoadReadings("12345678,99002256DE,24,12,25,10,01,53,I,3;12345679,99002256DF,24,12,25,10,02,00,O,0", dt)
            Assert.True(sock.Send(New Protocol_XTERM().buildPacketXTerm("NG00001", "1.07", dt)))

            ' Giving the second reading the first tag alters the content while the checksums stay
            ' as built, so the packet is refused.
            Assert.False(sock.Send(packet.Replace(">00002256DF", ">00002256DE")))
            Assert.False(sock.Send("M" & packet.Substring(1)))
            sock.closeSocket()
        Finally
            server.Kill()
        End Try
    End Sub
End Class
