Imports clsNaNo.NaNoProtocol

Public Class CwtReaderWriterTests
    ''' <summary>
    ''' Each test instance gets its own temp file name from a fresh GUID, so the two facts never
    ''' share a file.
    ''' </summary>
    Private ReadOnly cwtFile As String = Path.Combine(Path.GetTempPath(), "cwt_" & Guid.NewGuid().ToString("N") & ".cwt")

    <Fact>
    Public Sub WriteThenReadGivesBackTheBlocks()
        Dim rw As New CwtReaderWriter()
        rw.Write(cwtFile, "NG00001", "01.02.400", "NG-GPRS", "AA01", "BB02", "P2PDATA", "SMSDATA", "SCSDATA")
        Dim g1 = "", g2 = "", p2p = "", sms = "", scs = ""
        ' Reading back works with another serial of the same NG prefix and a firmware that differs
        ' from the written "01.02.400" only after its first dot.
        rw.Read(cwtFile, "NG00009", "01.07.500", "NG-GPRS", g1, g2, p2p, sms, scs)
        Assert.Equal({"AA01", "BB02", "P2PDATA", "SMSDATA", "SCSDATA"}, {g1, g2, p2p, sms, scs})
        Assert.True(rw.IsXMLCwtFile(cwtFile))
    End Sub

    <Fact>
    Public Sub ReadRefusesAnotherModelFirmwareOrType()
        Dim rw As New CwtReaderWriter()
        rw.Write(cwtFile, "NG00001", "01.02.400", "NG-GPRS", "A", "B", "C", "D", "E")
        Dim x = ""
        ' Each call changes one field from the written values; the message names the check that
        ' refused it.
        Assert.Equal("Different device model !!", Assert.Throws(Of Exception)(Sub() rw.Read(cwtFile, "NN00001", "01.02", "NG-GPRS", x, x, x, x, x)).Message)
        Assert.Equal("Different firmware !!", Assert.Throws(Of Exception)(Sub() rw.Read(cwtFile, "NG00001", "02.02", "NG-GPRS", x, x, x, x, x)).Message)
        Assert.Equal("Different device type !!", Assert.Throws(Of Exception)(Sub() rw.Read(cwtFile, "NG00001", "01.02", "NG-GSM", x, x, x, x, x)).Message)
        ' A root holding only a serial element is not taken for a CWT file.
        File.WriteAllText(cwtFile, "<root><SERIALNUMBER>x</SERIALNUMBER></root>")
        Assert.False(rw.IsXMLCwtFile(cwtFile))
    End Sub
End Class
