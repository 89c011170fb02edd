' Sends a built packet over TCP and judges from the server's reply whether it was accepted. Call
' start to connect, then Send for each packet, then closeSocket. Send uses the client that
' openSocket created, so it needs a successful start first. The protocol type only changes which
' reply counts as acceptance.
Imports System.Net.Sockets

Public Class Socket_Management
    Private clientSocketLocal As System.Net.Sockets.TcpClient
    Private localStream As System.Net.Sockets.NetworkStream = Nothing
    Private Const timeWaitOne As Integer = 2000

    Private myServerIp As String = ""
    Private myTcpPort As Integer = 0
    Private strRispostaSocket As String = ""
    Private myProtocolType As enumProtocol = enumProtocol.standard

    Private Const rispostaOKStandard As String = "A"
    Private Const rispostaOKNonStandard As String = "ENDOK" & vbCr & vbLf

    Public Sub New(ByVal ipServer As String, ByVal tcpPort As Integer, ByVal typeProtocol As enumProtocol)
        myServerIp = ipServer
        myTcpPort = tcpPort
        myProtocolType = typeProtocol
    End Sub

    Public Function start() As Boolean
        ' An empty address or a non-positive port returns False without trying to connect.
        If myServerIp = "" Or myTcpPort <= 0 Then
            Return False
        End If
        Return openSocket()
    End Function

    Public Function Send(ByVal packet As String) As Boolean
        strRispostaSocket = ""

        localStream = clientSocketLocal.GetStream()

        localStream.Write(Text.Encoding.ASCII.GetBytes(packet), 0, Text.Encoding.ASCII.GetBytes(packet).Length)
        localStream.Flush()

        ' 65500 is above the 65000 limit in RiceviRisposta, so the read has no timeout and Send
        ' blocks until the server answers or closes.
        Return AnalizzaRisposta(65500, clientSocketLocal.ReceiveBufferSize)
    End Function

    Public Sub closeSocket()
        localStream.Close()
        clientSocketLocal.Close()
    End Sub

    Private Function openSocket() As Boolean
        clientSocketLocal = New TcpClient

        Dim result As IAsyncResult = clientSocketLocal.BeginConnect(myServerIp, myTcpPort, Nothing, Nothing)

        Dim waitHandle As System.Threading.WaitHandle = result.AsyncWaitHandle

        ' A refused connection returns False, but a timeout after 2000 ms throws TimeoutException,
        ' so callers of start must handle both.
        If result.AsyncWaitHandle.WaitOne(timeWaitOne, False) Then
            Try
                clientSocketLocal.EndConnect(result)
            Catch ex As SocketException
                clientSocketLocal.Close()
                Return False
            End Try
            localStream = clientSocketLocal.GetStream()
        Else
            'Timed out
            clientSocketLocal.Close()
            Throw New TimeoutException()
        End If


        Return True
    End Function

    Private Function AnalizzaRisposta(ByVal timeout As Integer, ByVal bufferLength As Integer) As Boolean
        Dim VerificaRisp As String

        VerificaRisp = RiceviRisposta(timeout, bufferLength)

        Select Case myProtocolType
            Case enumProtocol.standard
                ' A standard reply must be exactly one character, "A" or "a".
                If VerificaRisp.Length = 1 _
          AndAlso VerificaRisp.Substring(0, 1).ToUpper = rispostaOKStandard Then
                    Return True
                End If

            Case Else
                ' A reply must start with "ENDOK" plus CR LF, in any letter case; trailing text is
                ' allowed.
                If VerificaRisp.Length >= 7 _
              AndAlso VerificaRisp.Substring(0, 7).ToUpper = rispostaOKNonStandard Then
                    Return True
                End If
        End Select

        Return False
    End Function

    Private Function RiceviRisposta(ByVal maxTimeout As Integer, ByVal dimBuffer As Integer) As String
        Dim bytes(dimBuffer) As [Byte]
        Dim i As Int32 = 0

        'Il timeout non può essere 0
        If maxTimeout > 65000 Then
            localStream.ReadTimeout = -1
        Else
            localStream.ReadTimeout = maxTimeout
        End If

        ' Only the bytes from this single Read are checked. A closed connection reads 0 bytes,
        ' which gives an empty reply that is rejected.
        i = localStream.Read(bytes, 0, dimBuffer)

        'Ripristiniamo il read timeout infinito
        localStream.ReadTimeout = -1

        Return Text.Encoding.ASCII.GetString(bytes).Substring(0, i)

    End Function

End Class
