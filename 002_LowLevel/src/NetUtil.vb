Imports System.Net, System.Net.Dns

Public Class NetUtil
    Public Shared ReadOnly Property MyIpAddressList() As List(Of String)
        Get
            Dim l As New List(Of String)
            For r As Integer = 0 To Net.Dns.GetHostAddresses(Net.Dns.GetHostName()).Length - 1
                Dim s As String
                ' Addresses containing ":" are IPv6 and are skipped, so the list holds only IPv4
                ' addresses and may be empty.
                If Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(r).ToString.Contains(":") = False Then
                    s = Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(r).ToString
                    l.Add(s)
                End If
            Next
            Return l
        End Get
    End Property
    ''' <summary>
    ''' Restituisce l'Ip Address della postazione corrente
    ''' </summary>
    Public Shared Function IpMio() As System.Net.IpAddress
        Dim ipAddress As System.Net.IpAddress = Nothing
        For r As Integer = 0 To Net.Dns.GetHostAddresses(Net.Dns.GetHostName()).Length - 1
            If Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(r).ToString.Contains(":") = False Then
                ipAddress = Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(r)
                Exit For
            End If
        Next
        ' Nothing when the host has no IPv4 address; otherwise the first one DNS returns.
        Return ipAddress
    End Function
    ''' <summary>
    ''' Verifica la differenza di orologio tra la locale (corretta col fuso orario) e UTC (Greenwich Mean Time)
    ''' </summary>
    ''' <param name="maxTimeDiff">Max Time Difference in secondi</param>
    Public Shared Function verificaOrologio(ByVal tempo As String, ByVal localUtc As EnumDateFormat, ByVal maxTimeDiff As Integer) As String
        Dim res As String = ""
        Dim diffSecGMT As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim diffSecLocal As TimeSpan
        If localUtc = EnumDateFormat.locale Then
            ' DateTime subtraction ignores Kind, so the local clock gives seconds since 1970 plus
            ' the UTC offset, e.g. 3600 more at UTC+1.
            diffSecLocal = Now - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Else
            diffSecLocal = diffSecGMT
        End If

        ' The first two characters of tempo are skipped and the rest is read as hexadecimal
        ' seconds, e.g. "xx3C" gives 60.
        Dim secComputer As Double = "&H" & tempo.Substring(2)

        If (Math.Abs(secComputer - diffSecLocal.TotalSeconds) > maxTimeDiff) Then
            '*** scarto troppo alto: allineo forzatamente l'orologio della postazione con quello del server
            res = "x" & Hex(diffSecGMT.TotalSeconds).ToString.PadLeft(8, "0"c)
        End If
        Return res
    End Function
End Class
