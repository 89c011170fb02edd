Imports LowLevel

' LowLevel's shared helpers: dates, SQL quoting, file names, DataTables, paths and device years.
Public Class LowLevelUtTests
    <Fact>
    Public Sub HelpersConvertDatesTextsTablesAndPaths()
        Dim d As New Date(2024, 3, 5, 7, 8, 9)
        ' DateToHex gives eight hex digits for this date, and HexToDate must return the same date
        ' to the second.
        Assert.Equal("65E6C4D9", ut.DateToHex(d))
        Assert.Equal(d, ut.HexToDate(ut.DateToHex(d)))
        Assert.Equal("2024-03-05 07:08:09", ut.DateToMysqlFormat(d))
        Assert.Equal("'O''Hara'", ut.Apici("O'Hara"))
        ' ApiciMySql doubles the backslash as well as the quote, while Apici only doubles quotes.
        Assert.Equal("'a\\b''c'", ut.ApiciMySql("a\b'c"))
        Assert.True(ut.IsGoodFileName("report 1.txt"))
        Assert.False(ut.IsGoodFileName("a/b.txt"))

        Dim dt As New DataTable()
        dt.Columns.Add("s", GetType(String))
        dt.Columns.Add("d", GetType(Date))
        dt.Columns.Add("n", GetType(Integer))
        dt.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value)
        ' ToglieNull replaces DBNull with each column type's empty value: an empty string,
        ' Date.MinValue and 0.
        ut.ToglieNull(dt)
        Assert.Equal({"", Date.MinValue, 0}, dt.Rows(0).ItemArray)
        Assert.Equal("param", ut.FromDataSetToString(ut.FromStringToDataset("param")))

        Assert.Equal(Path.GetDirectoryName(GetType(ut).Assembly.Location), ut.PathAssembly())
        ' A path ending in bin gives its parent plus the folder. A path with Release below bin
        ' keeps bin, puts the folder there and keeps the tail x.
        Assert.Equal("C:\App\Data", ut.SetPathFromBinToDataFolder("C:\App\bin", "Data"))
        Assert.Equal("C:\App\bin\Data\x", ut.SetPathFromBinToDataFolder("C:\App\bin\Release\x", "Data"))
        ' Readable digits are taken as they are: 24 gives 24.
        Assert.Equal(24, utDevices.XtermDecideYear("24", 5))
    End Sub

    <Fact>
    Public Sub HelpersFallBackOnBadInput()
        Assert.Equal(Date.MinValue, ut.HexToDate("not hex"))
        ' A path with no bin folder throws.
        Assert.Throws(Of Exception)(Function() ut.SetPathFromBinToDataFolder("C:\App\obj", "Data"))
        Dim yy = Now.Year Mod 1000
        ' Unreadable digits give the current year modulo 1000. Month 13, later than any real
        ' month, gives one less.
        Assert.Equal(yy, utDevices.XtermDecideYear("??", Now.Month))
        Assert.Equal(yy - 1, utDevices.XtermDecideYear("??", 13))
    End Sub
End Class
