' Stand-in for the network gateway and the NaNo devices behind it, so that NaNoProtocol's TCP/IP
' path can run where neither can be had. It listens on 127.0.0.1 only, answers the connect frame
' and "L" with its device list, ignores the "X0000d" keep-alive and passes each
' "C*SNG<serial>*<command>*!" frame to the device with that serial (Device.vb). A frame for a
' serial it does not hold, or that no device part understands, gets no reply.
' An SMS command batch "S<serial>*C<k1><k2><cipher>*!" is deciphered and applied to that device
' (Device.Settings.vb), with no reply.
' Usage: mono NaNoGateway.exe <port> <serial>[@<firmware>] ...   e.g. 0 NG00001 NN00002@02.05.510
' Port 0 takes a free port; the first line printed names the port in use.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    ReadOnly Devices As New List(Of Device)

    Sub Main(args As String())
        For Each arg In args.Skip(1)
            Dim part = arg.Split("@"c)
            Devices.Add(New Device(part(0), If(part.Length > 1, part(1), Device.DefaultFirmware)))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("NaNoGateway listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
            worker.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    ' Frames end in CRLF; a lone CR or LF is data (the connect frame's checksum can be either).
    ' Text travels in Encoding.Default, as the driver sends and reads it; each reply is one write.
    Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                Dim decoder = Encoding.Default.GetDecoder()
                Dim bytes(8191) As Byte, chars(8191) As Char, text As String = ""
                Do
                    Dim n = stream.Read(bytes, 0, bytes.Length)
                    If n = 0 Then Exit Do
                    text &= New String(chars, 0, decoder.GetChars(bytes, 0, n, chars, 0))
                    Dim cut = text.IndexOf(vbCrLf)
                    Do While cut >= 0
                        Dim reply = Answer(text.Substring(0, cut))
                        text = text.Substring(cut + 2)
                        cut = text.IndexOf(vbCrLf)
                        If reply Is Nothing Then Continue Do
                        Dim out = Encoding.Default.GetBytes(reply & vbCrLf)
                        stream.Write(out, 0, out.Length)
                    Loop
                Loop
            End Using
        Catch ex As IOException
            ' the driver closed or dropped the link
        End Try
    End Sub

    Function Answer(frame As String) As String
        If frame = "L" OrElse Mid(frame, 8) Like "AA00010+391234567891234567[?]DDDDDDDD?" Then
            Return "L" & Devices.Count.ToString("00000") & String.Concat(Devices.Select(Function(d) d.Serial & ";")) & "*!"
        End If
        If frame.StartsWith("C*SNG") AndAlso frame.EndsWith("*!") Then
            Dim star = frame.IndexOf("*"c, 5)
            Dim dev = Devices.Find(Function(d) d.Serial = frame.Substring(5, star - 5))
            If dev IsNot Nothing Then Return dev.Frame(frame.Substring(star + 1, frame.Length - star - 3))
        ElseIf frame Like "S*[*]C??*[*]!" Then
            ' SMS batch "S<serial>*C<k1><k2><cipher>*!": applied to that device, no reply.
            Dim star = frame.IndexOf("*"c)
            Dim dev = Devices.Find(Function(d) d.Serial = frame.Substring(1, star - 1))
            If dev IsNot Nothing Then dev.Sms(frame.Substring(star + 1, frame.Length - star - 3))
        End If
        Return Nothing
    End Function
End Module
