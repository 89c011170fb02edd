Imports System.Net
Imports LowLevel

Public Class DeviceDataTests
    ''' <summary>
    ''' Unix seconds in UTC; the builders stamp hex times that the asserts accept within ±60 s of
    ''' this.
    ''' </summary>
    Private Shared Function SecondsSince1970() As Long
        Return CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
    End Function

    <Fact>
    Public Sub CiphersGiveTheTextBack()
        Dim ds As New DataSet()
        Dim t = ds.Tables.Add("T")
        t.Columns.Add("s", GetType(String))
        t.Columns.Add("n", GetType(Integer))
        t.Rows.Add("Pippo è qui", 7)
        t.Rows.Add(DBNull.Value, 8)
        Dim enc As New Encryption()
        ' DataSetCrypt rewrites string cells in place; the next assert shows that a cell can be
        ' deciphered on its own with ut.decripto.
        enc.DataSetCrypt(ds)
        Assert.NotEqual("Pippo è qui", t.Rows(0)(0))
        Assert.Equal("Pippo è qui", ut.decripto(t.Rows(0)(0), 0, 200, 11))
        enc.DataSetDeCrypt(ds)
        ' DBNull and integer cells pass through both the cipher and the decipher unchanged.
        Assert.Equal({"Pippo è qui", 7, DBNull.Value, 8}, {t.Rows(0)(0), t.Rows(0)(1), t.Rows(1)(0), t.Rows(1)(1)})

        Dim hidden = ut.MyCripto("abcXYZ{}")
        ' Eight plain chars become sixteen, two for each char.
        Assert.Equal(16, hidden.Length)
        Assert.Equal("abcXYZ{}", ut.MyDecripto(hidden))
    End Sub

    <Fact>
    Public Sub BuildersWriteTheirLayoutsWithChecksums()
        Dim std As New Protocol_Standard()
        Dim header = std.BuildHeader(New Protocol_Standard_Header With {.SerialNumber = "NG00001X", .Firmware = 2.3, .Period = 60, .Display = True, .SIMNUmber = "3331234567"})
        ' The serial is cut to seven chars, the eighth ("X") dropped; Period 60 shows as hex
        ' "003C"; the SIM number is followed by ten '?'.
        Assert.Equal("NG0000145003C13331234567??????????", header.Substring(0, 34))
        ' The characters between offset 34 and the last one are hex Unix seconds; the last char is
        ' the check char that calcolachecksum verifies.
        Assert.InRange(CLng("&H" & header.Substring(34, header.Length - 35)), SecondsSince1970() - 60, SecondsSince1970() + 60)
        Assert.True(Protocol_Function.calcolachecksum(header))

        Dim rec As New Protocol_Standard_Data With {.TagCode = "99002256DE", .DateEvent = New Date(2024, 1, 2, 3, 4, 5), .ReadingType = enumSTDProt_ReadingType.Uscita,
            .Task = 4, .Latitude = "45.5", .Longitude = "9,25", .GPSDate = New Date(2024, 1, 2, 3, 4, 0)}
        ' The event time is written as hex Unix seconds read as UTC: 2024-01-02 03:04:05 gives
        ' 65937D25, and the GPS time five seconds earlier gives 65937D20; a latitude with a dot
        ' and a longitude with a comma are both accepted.
        Assert.Equal("GD0003abc000199002256DE65937D2522081390E00B47B9D065937D20Uo", std.BuildData(enumSTDProt_PacketType.WithGPS, enumSTDProt_DataType.Reading, rec, Nothing, "abc"))

        Dim rec2x As New Protocol_2x_Data With {.TagCode = "2256DE", .DateEvent = New Date(2024, 1, 2, 3, 4, 0), .ReadingType = enumSTDProt_ReadingType.Ingresso, .Task = 4}
        ' The six-char tag is zero-padded to ten ("00002256DE"), the SIM number is quoted in the
        ' PHN field and padded with '?', the header check char sits between stars after the IP,
        ' and the packet ends in CRLF: the layout ReadingsServer.OtherIsRight checks.
        Assert.Equal("NG00001F 2.2*RD*T005G10MRD00000OF0000000000PHN""3331234567"",????????????????????????????????????IP127.0.0.1*e*>00002256DE020124030421T" & vbCrLf,
                     New Protocol_2x().BuildPacket("NG00001", enum2xProt_DataType.Reading, 5, True, False, "3331234567", "127.0.0.1", rec2x))

        Dim dt As New Read_Dev_Table()
        Dim r As Read_Dev_Row = dt.NewRow()
        r.TagCode = "99002256DE"
        r.ReadDate = New Date(2024, 1, 2, 3, 4, 0)
        r.ReadType = "I"
        r.Task = "3"
        dt.AddRead_Dev(r)
        Dim xterm As New Protocol_XTERM()
        ' With no SIM number the PHN field is a comma and 48 '?', and the IP field is 0.0.0.0.
        Assert.Equal("NG00001F1.07*RD*T255G01MRD10004OF0000000000PHN," & New String("?"c, 48) & "IP0.0.0.0*'*>99002256DE020124030419h", xterm.buildPacketXTerm("NG00001", "1.07", dt))

        ' What the builders refuse: a serial number that does not fill the XTERM header, unreadable
        ' firmware and coordinates.
        Assert.Equal("", xterm.buildPacketXTerm("NG000012", "1.07", dt))
        ' Unreadable input gives fixed fallback fields instead of an exception.
        Assert.Equal({"00", "B0000000", "00000000"}, {Protocol_Function.calcolaFW("2"), Protocol_Function.ConvertLatitudeStandardHexFormat(""), Protocol_Function.ConvertLongitudeStandardHexFormat("east")})
    End Sub

    <Fact>
    Public Sub ReadOutsLoadIntoTheTable()
        Dim dt As New Read_Dev_Table()
        Dim manager As Read_Dev_Manager = New Read_Dev_Manager_XTERM()
        ' Records are ';'-separated; the record with tag FFFFFFFFFF adds no row, and the date
        ' fields DD,MM,YY give 24/12/2025.
        manager.LoadReadings("12345678,99002256DE,24,12,25,10,01,53,I,3;0,FFFFFFFFFF,24,12,25,10,01,53,I,3;", dt)
        Dim r As Read_Dev_Row = dt.Rows(0)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"12345678", "99002256DE", "3"}, {r.TagCodeOtto, r.TagCode, r.Task})
        Assert.Equal(New Date(2025, 12, 24, 10, 1, 53), r.ReadDate)
        Assert.Equal(Read_Dev_Row.enumReadType.ingresso, r.ReadType_Enum)
        Assert.True(manager.CheckData(dt))
        ' A non-numeric year is corrected and the table flagged; a later clean batch is not flagged.
        manager.LoadReadings("1,99002256DE,24,12,xx,10,01,53,I,3", dt, True)
        ' The third argument makes the year "xx" be replaced instead of refused, and the table
        ' records that.
        Assert.True(dt.AutomaticallyYearModified)
        Dim clean As New Read_Dev_Table()
        manager.LoadReadings("1,99002256DE,24,12,25,10,01,53,I,3", clean, True)
        Assert.False(clean.AutomaticallyYearModified)

        ' Renleren records carry no leading eight-char tag but add latitude, longitude and a GPS
        ' date; the record read here is the one found at Rows(0).
        Call New Read_Dev_Manager_Renleren().LoadReadings("99002256DE,24,12,25,10,01,53,O,0,45.5,9.25,2025-12-24 10:00:00", dt)
        r = dt.Rows(0)
        Assert.Equal({"99002256DE", "45.5", "9.25"}, {r.TagCode, r.Latitude, r.Longitude})
        Assert.Equal({New Date(2025, 12, 24, 10, 1, 53), New Date(2025, 12, 24, 10, 0, 0)}, {r.ReadDate, r.GPS_Date})
        Assert.Equal(Read_Dev_Row.enumReadType.uscita, r.ReadType_Enum)

        ' A Proxim record has no read type field and gets "CC".
        Call New Read_Dev_Manager_Proxim().LoadReadings("x,99002256DE,24,12,25,10,01,53", dt)
        r = dt.Rows(0)
        Assert.Equal({"99002256DE", "CC"}, {r.TagCode, r.ReadType})
        Assert.Equal(New Date(2025, 12, 24, 10, 1, 53), r.ReadDate)

        ' A read-out with an impossible date is kept, flagged and put last.
        manager = New Read_Dev_Manager_NaNo()
        ' 31/02 is no valid date, so that record gets ReadError and Order 100002, and CheckData
        ' fails; the row without GPS keeps GPS_Date at 1899-12-30.
        manager.LoadReadings("99002256DE,24,12,25,10,01,53,I,0;99002256DF,31,02,25,10,01,53,I,0", dt)
        Assert.Equal(New Date(1899, 12, 30), CType(dt.Rows(0), Read_Dev_Row).GPS_Date)
        r = dt.Rows(1)
        Assert.True(r.ReadError)
        Assert.Equal(100002, r.Order)
        Assert.False(manager.CheckData(dt))
    End Sub

    <Fact>
    Public Sub NetUtilGivesTheIPv4AddressesAndChecksTheClock()
        ' Only IPv4 addresses of this host count; IpMio is the first of them.
        Dim expected = Dns.GetHostAddresses(Dns.GetHostName()).Where(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork).Select(Function(a) a.ToString()).ToList()
        Assert.Equal(expected, NetUtil.MyIpAddressList)
        Assert.Equal(expected.FirstOrDefault(), NetUtil.IpMio()?.ToString())

        ' The two chars before the hex time are a prefix; a clock within the 60 s tolerance gives
        ' an empty answer.
        Assert.Equal("", NetUtil.verificaOrologio("xx" & Hex(SecondsSince1970()), EnumDateFormat.UTC, 60))
        ' Time 0 is far outside the tolerance, so the answer is "x" followed by the current time
        ' in hex.
        Dim reset = NetUtil.verificaOrologio("xx0", EnumDateFormat.UTC, 60)
        Assert.Equal("x", reset.Substring(0, 1))
        Assert.InRange(CLng("&H" & reset.Substring(1)), SecondsSince1970() - 60, SecondsSince1970() + 60)
    End Sub
End Class
