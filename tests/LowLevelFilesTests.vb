Imports LowLevel

' LowLevel's file jobs: simple XML reading, export to spreadsheet HTML and zip archives.
Public Class LowLevelFilesTests
    Inherits LowLevelTempFolder

    <Fact>
    Public Sub XmlAdapterReadsElementsAttributesAndChildRows()
        Dim xml = Path.Combine(dir, "in.xml")
        ' One element with only an attribute, one with text and an attribute, and a master element
        ' holding two child rows.
        File.WriteAllText(xml, "<root><cfg a=""1""/><txt b=""2"">hello</txt><list name=""L""><item k=""x"" v=""1""/><item k=""y"" v=""2""/></list></root>")
        Dim xa As New xmlAdapter(xml)
        Assert.Equal("hello", xa.searchSingleElement("txt"))
        Assert.Equal("1", xa.searchSingleElement("cfg", "a"))
        Assert.Equal("2", xa.searchSingleElement("txt", "b"))
        ' A missing attribute or an empty element name gives an empty string, not an exception.
        Assert.Equal("", xa.searchSingleElement("cfg", "missing"))
        Assert.Equal("", xa.searchSingleElement(""))
        Dim dt As New DataTable()
        ' The fourth argument stays at its default. Calling fill twice on the same table must
        ' still leave two rows, not four. The columns come out as the master attribute's value
        ' under the element's name, then the children's attributes.
        xa.fill(dt, "list", "name", , "item")
        xa.fill(dt, "list", "name", , "item")
        Assert.Equal({"list", "k", "v"}, Array.ConvertAll(dt.Columns.Cast(Of DataColumn).ToArray(), Function(c) c.ColumnName))
        Assert.Equal({"L", "y", "2"}, dt.Rows(1).ItemArray)
        Assert.Equal(2, dt.Rows.Count)
        Dim masterOnly As New DataTable()
        ' Without a child element name, fill adds no rows for the master element alone.
        xa.fill(masterOnly, "list")
        Assert.Equal(0, masterOnly.Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportWritesTheExportableColumnsAsAnHtmlTable()
        Dim dt As New DataTable()
        dt.Columns.Add("Code")
        dt.Columns.Add("Name")
        ' A column whose isexportable extended property is 0 is left out, both its header and its
        ' values.
        dt.Columns.Add("Secret").ExtendedProperties("isexportable") = "0"
        dt.Rows.Add("007", "Alpha", "s3cret")
        ' Markup characters must come out HTML-escaped, and DBNull as an empty cell.
        dt.Rows.Add("A<B&C", DBNull.Value, "x")
        Dim file = Path.Combine(dir, "export.xls")
        Dim ex As New Export_Excel()
        ' The third argument controls the header row: True writes the header cells, False leaves
        ' them out.
        ex.Export_Datatable(dt, file, True)
        Dim html = IO.File.ReadAllText(file)
        Assert.Contains("<td class=""header"">Code</td>", html)
        Assert.Contains("<td class=""text"">007</td>" & vbCrLf & "<td class=""text"">Alpha</td>" & vbCrLf & "</tr>", html)
        Assert.Contains("<td class=""text"">A&lt;B&amp;C</td>" & vbCrLf & "<td class=""text""></td>", html)
        Assert.DoesNotContain("Secret", html)
        Assert.DoesNotContain("s3cret", html)
        ex.Export_Datatable(dt, file, False)
        Assert.DoesNotContain("class=""header""", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub ZipOfAFolderExtractsToTheSameFiles()
        Dim src = Path.Combine(dir, "src")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        File.WriteAllText(Path.Combine(src, "a.txt"), "first")
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "second")
        Dim zip = Path.Combine(dir, "x.zip")
        ' A folder and then a single file go into the same zip. As the checks below show, the
        ' names end up relative to dir.
        ut.ZippaDirectory(src, zip, dir)
        Dim one = Path.Combine(dir, "c.txt")
        File.WriteAllText(one, "third")
        ut.ZippaFile(one, zip, dir)
        ' The working directory is saved so the test can show that a failing ZippaFile leaves it
        ' unchanged.
        Dim cwd = Directory.GetCurrentDirectory()
        Assert.ThrowsAny(Of Exception)(Sub() ut.ZippaFile(Path.Combine(dir, "missing.txt"), zip, dir))
        Assert.Equal(cwd, Directory.GetCurrentDirectory())
        Dim outDir = Path.Combine(dir, "out")
        ut.ExtractArchive(zip, outDir)
        ' The names kept in the zip depend on the path separator (see the README), so only the ends
        ' of the extracted paths are compared.
        Dim got = Directory.GetFiles(outDir, "*", SearchOption.AllDirectories)
        Assert.Equal(3, got.Length)
        For Each f In {"src/a.txt", "src/sub/b.txt", "c.txt"}
            ' Each expected path must match exactly one extracted file, whose content equals the
            ' source under dir.
            Dim found = Assert.Single(got, Function(g) g.EndsWith("/" & f))
            Assert.Equal(File.ReadAllText(Path.Combine(dir, f)), File.ReadAllText(found))
        Next
    End Sub

    <Fact>
    Public Sub ExtractArchiveSkipsEntriesOutsideItsFolder()
        Dim zip = Path.Combine(dir, "evil.zip")
        ' One entry's name climbs out of the target folder with ../ and the other is plain; each
        ' holds one byte.
        Using zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(zip))
            For Each name In {"../evil.txt", "good.txt"}
                zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(name))
                zs.Write({65}, 0, 1)
            Next
        End Using
        ut.ExtractArchive(zip, Path.Combine(dir, "out"))
        Assert.True(File.Exists(Path.Combine(dir, "out", "good.txt")))
        ' The plain entry is extracted, while nothing is written one level above out.
        Assert.False(File.Exists(Path.Combine(dir, "evil.txt")))
    End Sub
End Class

' Gives each test of the LowLevel file jobs its own temporary folder and removes it afterwards.
Public MustInherit Class LowLevelTempFolder
    Implements IDisposable
    ''' <summary>
    ''' A GUID in N form gives a fresh folder under the temp path. xunit builds a new instance for
    ''' each test, so every test gets its own folder.
    ''' </summary>
    Protected ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ll_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive because tests leave subfolders such as src and out inside.
        Directory.Delete(dir, True)
    End Sub
End Class
