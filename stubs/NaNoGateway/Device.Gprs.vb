' GD raw memory, GPRS, GPS and backup-event commands of the NaNo device stand-in (Device.vb).
' Memory layout (GD addresses, multi-byte numbers big-endian), filled by GD writes:
'   00000A  cipher setup: one byte, then the offset (00000B) and the period (00000C) of the cipher
'   000007  backup-event count, 2 bytes; the events from 000B77, 5 bytes each: code, Unix time (4)
'   004FFE  GPS position count, 2 bytes; the positions from 005000, oldest first, 12 bytes each:
'           first coordinate + 90 and second + 180 in millionths of a degree (4 + 4), Unix time (4)
' The GPRS schedule, failure phone id and reserved tag are kept as the driver writes them, the IGP
' groups (A APN, G and B servers, F FTP) by group letter, kept plain: "D" sends fields plain, "C"
' enciphered.
Imports LowLevel

Partial Public Class Device
    Const BackupCount = &H7, BackupRing = &HB77, GpsCount = &H4FFE, GpsLog = &H5000
    Public Gprs As String = "0#3FFF00:00FFFF07"        ' CGP: no GPRS
    Public PhoneId As String = "EEEE"                  ' KFSS: none
    Public ReservedTag As String = "FFFFFFFFFF"        ' NTG: none
    ReadOnly Igp As New Dictionary(Of String, String)  ' "A", "G", "B", "F" -> fields

    ''' <summary>The protocol's cipher: LowLevel's Encryption has the driver's tables and steps.</summary>
    Public Shared Function Cipher(text As String, offset As Integer, period As Integer, Optional decipher As Boolean = False) As String
        Dim enc As New Encryption()
        Return If(decipher, enc.Decripto(text, offset, period), enc.Cripto(text, offset, period))
    End Function

    ' Enciphers or deciphers with the setup the device gives at 00000A.
    Function DeviceCipher(text As String, Optional decipher As Boolean = False) As String
        Return Cipher(text, Memory(&HB), Memory(&HC), decipher)
    End Function

    Function Keep(ByRef field As String, value As String, tag As String) As String
        field = value
        Return tag & ":>"
    End Function

    Function MemoryHex(address As Integer, length As Integer) As String
        Return BitConverter.ToString(Memory, address, length).Replace("-", "")
    End Function

    Function MemoryNumber(address As Integer) As Integer
        Return Memory(address) * 256 + Memory(address + 1)
    End Function

    ' "<GDH<address, 6 hex>,<length, 6 decimal>"
    Function ReadMemory(command As String) As String
        Return "GDH:" & MemoryHex(Convert.ToInt32(Mid(command, 5, 6), 16), CInt(Mid(command, 12, 6))) & "<"
    End Function

    ' ">GDH<address>,<length>,<hex bytes>"
    Function WriteMemory(command As String) As String
        Dim part = Mid(command, 5).Split(","c)
        For i = 0 To CInt(part(1)) - 1
            Memory(Convert.ToInt32(part(0), 16) + i) = Convert.ToByte(part(2).Substring(2 * i, 2), 16)
        Next
        Return "GDH:>"
    End Function

    ' All events held, oldest first.
    Function BackupEvents() As String
        Dim events = Enumerable.Range(0, MemoryNumber(BackupCount)).Select(Function(k) MemoryHex(BackupRing + 5 * k, 5))
        Return "BKP:>" & String.Join(vbCrLf & ">", events) & vbCrLf & "<"
    End Function

    ' "<DRZnnn": the last nnn positions, newest first.
    Function Positions(command As String) As String
        Dim count = MemoryNumber(GpsCount)
        Dim last = Enumerable.Range(1, Math.Min(CInt(Mid(command, 5)), count)).Select(Function(k) MemoryHex(GpsLog + 12 * (count - k), 12))
        Return "DRZ:>" & String.Join(vbCr & ">", last) & vbCr & "<"
    End Function

    ' An IGP group: name 50, user 20, password 20, port (the rest); unset, all filler.
    Function IgpFields(group As String) As String()
        Dim text As String = Nothing
        If Not Igp.TryGetValue(group, text) Then text = New String(If(group = "F", ChrW(255), """"c), 96)
        Return {text.Substring(0, 50), text.Substring(50, 20), text.Substring(70, 20), text.Substring(90)}
    End Function

    ' ">IGP<D|C><group><fields>"; each FTP field is enciphered from its own start.
    Function SetIgp(command As String) As String
        Igp(Mid(command, 6, 1)) = Mid(command, 7)
        If Mid(command, 5, 1) = "C" Then Igp(Mid(command, 6, 1)) = String.Concat(IgpFields(Mid(command, 6, 1)).Select(Function(f) DeviceCipher(f, True)))
        Return "IGP:>"
    End Function

    ' "<IGPD": APN, user, password, then server and port of G and of B.
    ' "<IGPC": APN, user, password, then the port, server, user and password of F, enciphered.
    Function GetIgp(command As String) As String
        If Mid(command, 5) = "D" Then
            Dim a = IgpFields("A"), g = IgpFields("G"), b = IgpFields("B")
            Return "IGP:" & a(0) & a(1) & a(2) & g(0) & g(3) & b(0) & b(3)
        End If
        Dim apn = IgpFields("A"), ftp = IgpFields("F")
        Return "IGP:" & String.Concat({apn(0), apn(1), apn(2), ftp(3), ftp(0), ftp(1), ftp(2)}.Select(Function(f) DeviceCipher(f))) & "<"
    End Function
End Class
