' Stand-in for the readings server that receives device packets over TCP; the real server cannot be had.
' Usage: mono ReadingsServer.exe [port] [standard|other]. It listens on 127.0.0.1 (port 0, the default,
' takes a free one), prints that port on its first line, and answers every packet it receives: "A" for
' the standard protocol or "ENDOK" + CRLF for the others when the packet's checksum chars are right,
' "N" or "ENDKO" + CRLF when they are not.
Module Program

    Sub Main(args As String())
        Dim standard = args.Length < 2 OrElse args(1) <> "other"
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 0))
        listener.Start()
        Console.WriteLine("ReadingsServer stand-in (" & If(standard, "standard", "other") & " protocol) listening on 127.0.0.1:" &
                          CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client, standard))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, standard As Boolean)
        Dim stream = client.GetStream()
        Dim buffer(65535) As Byte
        Try
            Do
                Dim n = stream.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do
                Dim packet = Text.Encoding.ASCII.GetString(buffer, 0, n)
                Do While stream.DataAvailable
                    n = stream.Read(buffer, 0, buffer.Length)
                    packet &= Text.Encoding.ASCII.GetString(buffer, 0, n)
                Loop
                Dim reply As String
                If standard Then
                    reply = If(StandardIsRight(packet), "A", "N")
                Else
                    reply = If(OtherIsRight(packet), "ENDOK", "ENDKO") & vbCrLf
                End If
                stream.Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
            Loop
        Catch ex As IO.IOException
            ' The sender hung up.
        End Try
        client.Close()
    End Sub

    ' The devices' check char: the sum of the char codes, kept in 0 to 255, indexes this table.
    Private Function Checksum(s As String) As Char
        Dim table = "0Pp!1AQaq""2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy" & vbLf & "*:JZjz+;Kk,<Ll" & vbCr & "-=Mm.>Nn/?Oo"
        Dim sum = 0
        For Each c In s
            sum += AscW(c)
        Next
        Return table((sum Mod 256) Mod table.Length)
    End Function

    ' A standard header or data packet ends in the check char of everything before it.
    Private Function StandardIsRight(p As String) As Boolean
        Return p.Length > 1 AndAlso Checksum(p.Substring(0, p.Length - 1)) = p(p.Length - 1)
    End Function

    ' A 2x or XTERM packet: a header whose 52-char PHN field is followed by IP<address>, then "*",
    ' the check char of the header and "*"; then records of ">", a body and the body's check char
    ' (which may itself be ">"); a 2x packet ends in CRLF.
    Private Function OtherIsRight(p As String) As Boolean
        If p.EndsWith(vbCrLf) Then p = p.Substring(0, p.Length - 2)
        If p.IndexOf("PHN") < 0 Then Return False
        Dim star = p.IndexOf("*", p.IndexOf("PHN") + 52)
        If star < 0 OrElse star + 2 >= p.Length OrElse p(star + 2) <> "*" OrElse Checksum(p.Substring(0, star)) <> p(star + 1) Then Return False
        Dim start = star + 3
        Do While start < p.Length
            If p(start) <> ">" OrElse start + 2 >= p.Length Then Return False
            Dim nextStart = p.IndexOf(">", start + 2)
            If nextStart < 0 OrElse nextStart = p.Length - 1 Then
                nextStart = p.Length
            ElseIf p(nextStart + 1) = ">" Then
                nextStart += 1
            End If
            If Checksum(p.Substring(start + 1, nextStart - start - 2)) <> p(nextStart - 1) Then Return False
            start = nextStart
        Loop
        Return True
    End Function

End Module
