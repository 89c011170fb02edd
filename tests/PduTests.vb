Imports System.Globalization
Imports System.Threading
Imports LowLevel

' Decod reads the time stamp as dd/MM/yy under any culture: the tests run under the culture
' the code was written for, it-IT, and under a month-first one.
Public Class PduTests
    Private Shared Function DecodIn(cultureName As String, pdu As String, sms As SMS_Message) As EnumPDUDecod
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(cultureName)
        Try
            Return New PDU_Management().Decod(pdu, sms)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Function

    <Fact>
    Public Sub AKnownPduGivesItsSenderTimeStampAndText()
        ' An 11-digit sender padded with F to whole octets, and the time zone +3 h (octet "21").
        Dim sms As New SMS_Message()
        Assert.Equal(EnumPDUDecod.OK, DecodIn("it-IT", "07917283010010F5040B917238880900F10000993092516195210AE8329BFD4697D9EC37", sms))
        Assert.Equal({"+27381000015", "+27838890001", "29/03/99 15:16:59 +3 GMT", "hellohello"}, {sms.ServiceCenter, sms.PhoneNumber, sms.TimeStamp, sms.Message})
        Assert.Equal(New Date(1999, 3, 29, 15, 16, 59), sms.ReceivingDate)
        Assert.Equal({1, 1}, {sms.PartsNumber, sms.PartOfMessage})

        ' A PDU cut short after the sender.
        Assert.Equal(EnumPDUDecod.IncompleteMessage, DecodIn("it-IT", "07917283010010F5040B917238880900F1", sms))
        Assert.Equal({"+27381000015", "", ""}, {sms.ServiceCenter, sms.PhoneNumber, sms.Message})

        ' Seven characters fill seven octets with seven spare bits, and the 24th of December is
        ' read under a month-first culture.
        Assert.Equal(EnumPDUDecod.OK, DecodIn("en-US", "00040B917238880900F10000522142011035400761F1985C369F01", sms))
        Assert.Equal("abcdefg", sms.Message)
        Assert.Equal(New Date(2025, 12, 24, 10, 1, 53), sms.ReceivingDate)
    End Sub

    <Fact>
    Public Sub APartOfAConcatenatedSmsGivesItsPartNumberAndCount()
        ' Header 05 00 03, reference A7, 12 parts (0C), this is part 10 (0A).
        Dim sms As New SMS_Message()
        Assert.Equal(EnumPDUDecod.OK, DecodIn("it-IT", "00440C9193331332547600005221420110354010050003A70C0AA061391D442FBB5D", sms))
        Assert.Equal({"+393331234567", "24/12/25 10:01:53 +1 GMT", "Part ten.", "A7"}, {sms.PhoneNumber, sms.TimeStamp, sms.Message, sms.ID_MultipleMessage})
        Assert.Equal({12, 10}, {sms.PartsNumber, sms.PartOfMessage})
        Assert.Equal(New Date(2025, 12, 24, 10, 1, 53), sms.ReceivingDate)
    End Sub
End Class
