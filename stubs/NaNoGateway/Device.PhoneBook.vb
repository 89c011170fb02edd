' The stand-in device's phone book, SIM number, alert settings, alert texts and display message
' (see Device.vb). Each value is kept as written and answered back in the shape the driver reads.

Partial Public Class Device
    Public PhoneBook(9) As String                      ' speed numbers 1-9, Nothing = empty
    Public SIMNumber As String = ""
    Public DisplayText As String = ""
    ' Plain settings by tag, as the set command writes them and the get reads them: rings before
    ' the next number, alert retries (255 = none), SMS alert mode, battery alert flags and their
    ' phone ids (E = none), acoustic/extra flags, and the VRS/VRA alert texts, TAB-separated.
    Public AlertSettings As New Dictionary(Of String, String) From {
        {"TTV", "03"}, {"HMT", "255"}, {"AST", "00001000"}, {"AAL", "00000000"}, {"KFBS", "EEEE"},
        {"EXT", "1,0,0,0"}, {"VRS", vbTab & vbTab}, {"VRA", vbTab & vbTab}}

    ' "=phn-AT&N<pos>" reads "PHN:=*!;<number>" + CRLF; "=PHN-AT&Z<pos>=<number>" writes, an empty
    ' number clearing the position. The book holds positions 1-9 only.
    Function PhoneBookCommand(command As String) As String
        Dim part = Mid(command, 10).Split("="c)
        Dim pos = CInt(part(0))
        If pos < 1 OrElse pos > 9 Then Return "PHN:ERROR"
        If Mid(command, 9, 1) = "N" Then Return "PHN:=*!;" & PhoneBook(pos) & vbCrLf
        PhoneBook(pos) = part(1)
        Return "PHN:="
    End Function

    ' ">MSISDN" + the number padded with F to 21 chars; read back as the modem's "+CNUM" line.
    Function SIMNumberCommand(command As String) As String
        If command.StartsWith(">") Then
            SIMNumber = Mid(command, 8).TrimEnd("F"c)
            Return "MSISDN:>"
        End If
        Return "MSISDN:+CNUM: """ & SIMNumber & """," & If(SIMNumber.StartsWith("+"), "145", "129") & "<"
    End Function

    ' "<TAG" reads, ">TAG<value>" writes. VRS/VRA carry three texts TAB-padded to 160 chars each.
    Function AlertSettingCommand(command As String) As String
        Dim tag = AlertSettings.Keys.First(Function(k) Mid(command, 2).StartsWith(k))
        If command.StartsWith("<") Then Return tag & ":" & AlertSettings(tag) & If(tag = "EXT", "<", "")
        Dim value = Mid(command, tag.Length + 2)
        If tag.StartsWith("VR") Then
            value = String.Join(vbTab, {1, 161, 321}.Select(Function(i) Mid(value, i, 160).TrimEnd(ControlChars.Tab)))
        End If
        AlertSettings(tag) = value
        Return tag & ":>"
    End Function

    ' "=MID,<text>" shows the text on the display.
    Function DisplayMessageCommand(command As String) As String
        DisplayText = Mid(command, 6)
        Return "MID=OK"
    End Function
End Class
