Imports LowLevel

' LowLevel's XML-backed tables: language texts, LoaderConfig, help pages and update file lists.
' Alone: CheckProcess reads every process's name, which throws for one that exits meanwhile, as the
' stand-ins other classes start and stop do.
<Collection("Alone")>
Public Class LowLevelTablesTests
    Inherits LowLevelTempFolder

    <Fact>
    Public Sub AddedItalianResourceIsReadBackInXmlMode()
        Dim xml = Path.Combine(dir, "RTS_Language.xml")
        Dim db As New Lingue_DB()
        ' The XML file does not exist yet. AddItalianResource creates it and returns each new id
        ' as text, counting from 1.
        Assert.Equal("1", db.AddItalianResource(xml, "Ciao"))
        Assert.Equal("2", db.AddItalianResource(xml, "Porta aperta"))
        Dim dt As New Lingue_Table()
        db.LoadFromXML(dt, xml)
        Assert.Equal(2, db.getMaxID(dt))
        ' Only after the English text is saved can the lookups below tell the two languages apart.
        dt.Select("id='2'")(0).en = "Door open"
        db.SaveXML(dt, xml)

        Dim lm As New LanguageManager(enumLanguageMode.XMLfile, enumLanguage.italian, xml)
        ' In Italian mode, an id wrapped in @ signs gives the Italian text.
        Assert.Equal("Porta aperta", lm.GetString("@2@"))
        Assert.Equal("Door open", lm.ForcedGetMessage("2", enumLanguage.english))
        ' Both calls give the English text even though the manager is still Italian.
        Assert.Equal("Door open", lm.XMLDefaultMessage("2"))
        lm.language = enumLanguage.english
        Assert.Equal("Door open", lm.GetString("2"))
        ' Settings installs a shared manager. Lman is cleared at the end so no other test inherits
        ' it.
        Languages.Settings(enumLanguage.italian, xml)
        Assert.Equal("Ciao", Languages.GetMessage("1"))
        Assert.Equal("Door open", Languages.GetMessageWeb(New LanguageManager(enumLanguageMode.XMLfile, enumLanguage.english, xml), "2"))
        Languages.Lman = Nothing
    End Sub

    <Fact>
    Public Sub LanguageLookupsGiveEmptyOrBangsForBadIds()
        Dim xml = Path.Combine(dir, "RTS_Language.xml")
        Call New Lingue_DB().AddItalianResource(xml, "Ciao")
        Dim lm As New LanguageManager(enumLanguageMode.XMLfile, enumLanguage.italian, xml)
        ' GetString gives an empty string for a non-numeric id. The shared Languages helpers give
        ' three bangs for an unknown id or for a missing manager.
        Assert.Equal("", lm.GetString("abc"))
        Assert.Equal("!!!", Languages.GetMessage(lm, "99"))
        Assert.Equal("!!!", Languages.GetMessageWeb(Nothing, "1"))
    End Sub

    <Fact>
    Public Sub HelpPagesAreBuiltCopiedSavedAndLoaded()
        Dim hm As New Help_Manager()
        Dim ds As New Help_Data()
        hm.AddText(ds, "P1", Enum_Help_Text_Style.Nota, "100", Enum_Help_LangFileID.Help_Language)
        Dim grid As New Help_Grid_Input_Table()
        ' The empty label in the middle is not kept: each page's grid ends up with only L1 and L2.
        For Each label In {"L1", "", "L2"}
            Dim gi = grid.NewRow()
            gi.Row_Type = Enum_Help_Grid_RowType.text
            gi.Label_LangCode = label
            grid.AddHelp_Grid(gi)
        Next
        hm.AddGrid(ds, "P1", grid)
        hm.AddStandard(ds, "P1", Enum_Help_ObjectType.Header)
        Dim page = ds.Help_Structure.Select("PageName='P1'", "Order")
        ' Each Add appends with the next Order, 1 to 3. The Header standard object has no text
        ' row.
        Assert.Equal({1, 2, 3}, Array.ConvertAll(page, Function(r) r.Order))
        Assert.Equal("100", hm.getHelp_Text_row(ds, page(0).ObjectID).LangCode)
        Assert.Equal({"L1", "L2"}, Array.ConvertAll(hm.getHelp_GridRows(ds, page(1).ObjectID), Function(r) r.Label_LangCode))
        Assert.Null(hm.getHelp_Text_row(ds, page(2).ObjectID))

        ' P2 is copied while P1 still has all three objects. Deleting P1's first row afterwards
        ' renumbers P1 to 1 and 2 and leaves P2 with three.
        hm.CopyPage(ds, "P1", "P2")
        hm.DeleteStructureRow(ds, page(0))
        Dim xml = Path.Combine(dir, "help.xml")
        hm.SaveHelp(ds, xml)
        Dim loaded As New Help_Data()
        hm.LoadHelp(loaded, xml)
        Dim p1 = loaded.Help_Structure.Select("PageName='P1'", "Order")
        Dim p2 = loaded.Help_Structure.Select("PageName='P2'", "Order")
        Assert.Equal({Enum_Help_ObjectType.Grid, Enum_Help_ObjectType.Header}, Array.ConvertAll(p1, Function(r) r.ObjectType))
        Assert.Equal({1, 2}, Array.ConvertAll(p1, Function(r) r.Order))
        Assert.Equal(3, p2.Length)
        Assert.Equal("100", hm.getHelp_Text_row(loaded, p2(0).ObjectID).LangCode)
        Assert.Equal(2, hm.getHelp_GridRows(loaded, p2(1).ObjectID).Length)
        ' Two grid rows per page, P1 and P2, survive the save and load.
        Assert.Equal(4, loaded.Help_Grid.Rows.Count)
    End Sub

    ''' <summary>
    ''' Sets every column these rows are given, with SubFolder empty and the file marked as used by
    ''' RTS but not by RTS_Analyzer.
    ''' </summary>
    Private Shared Sub AddFile(dt As File_Table, name As String, version As String, Optional isProgram As Boolean = True, Optional exeToCheck As String = "")
        Dim r = dt.NewRow()
        r.FileName = name
        r.FileVersion = version
        r.isProgram = isProgram
        r.ExeToCheck = exeToCheck
        r.SubFolder = ""
        r.UsedInRTS = True
        r.UsedInRTS_Analyzer = False
        dt.AddFile(r)
    End Sub

    <Fact>
    Public Sub UpdateManagerProposesNewerFilesAndKeepsItsTables()
        Dim um As New Update_Manager()
        Dim client As New File_Table(), server As New File_Table(), result As New File_Table()
        AddFile(client, "RTS.exe", "9.0.0.0")
        AddFile(client, "Same.dll", "2.0.0.0")
        AddFile(client, "Unversioned.dll", "")
        AddFile(client, "Commas.dll", "1, 3, 0, 0")
        AddFile(server, "RTS.exe", "10.0.0.0")
        AddFile(server, "Same.dll", "2.0.0.0")
        AddFile(server, "Unversioned.dll", "")
        AddFile(server, "Commas.dll", "1, 4, 0, 0")
        ' Plugin.dll's list names rts.exe and it is proposed. Absent.dll's list names only
        ' absent.exe and it is not.
        AddFile(server, "Plugin.dll", "1.0.0.0", exeToCheck:="other.exe,rts.exe")
        AddFile(server, "Absent.dll", "1.0.0.0", exeToCheck:="absent.exe")
        AddFile(server, "readme.txt", "", isProgram:=False)
        ' Expected: RTS.exe, newer at 10 against 9; Commas.dll, whose comma-separated parts go
        ' from 1,3 to 1,4; Plugin.dll; and the non-program readme.txt. Equal or empty versions are
        ' skipped.
        um.CompareList(client, server, result)
        Assert.Equal({"RTS.exe", "Commas.dll", "Plugin.dll", "readme.txt"}, Array.ConvertAll(result.Select(), Function(r) r.FileName))
        Assert.Equal("10.0.0.0", result.Select()(0).FileVersion)
        ' CalculateZipToDownload derives the download name from result; the test fixes it for this
        ' list.
        Assert.Equal("Pellara_RTS_Update_10-50-X_SI.zip", um.CalculateZipToDownload(result))

        Dim xml = Path.Combine(dir, "files.xml")
        um.SaveFileTableOnFileXML(result, xml)
        Dim back As New File_Table()
        um.LoadFileTableFromFileXML(back, xml)
        Assert.Equal({"RTS.exe", "Commas.dll", "Plugin.dll", "readme.txt"}, Array.ConvertAll(back.Select(), Function(r) r.FileName))
        ' Loading from a missing file empties the table instead of throwing; back held four rows
        ' before.
        um.LoadFileTableFromFileXML(back, Path.Combine(dir, "missing.xml"))
        Assert.Equal(0, back.Rows.Count)

        Dim cfg As New Update_Config_Table()
        Dim c = cfg.NewRow()
        c.DownloadFolder = "dl"
        c.Language = enumLanguage.german
        cfg.AddUpdate_Config(c)
        um.SaveUpdate_ConfigXML(cfg, Path.Combine(dir, "cfg.xml"))
        Dim cfgBack As New Update_Config_Table()
        um.LoadUpdate_ConfigXML(cfgBack, Path.Combine(dir, "cfg.xml"))
        Assert.Equal(enumLanguage.german, cfgBack.Select()(0).Language)
        Assert.Equal("dl", cfgBack.Select()(0).DownloadFolder)

        Dim own = Process.GetCurrentProcess().ProcessName
        ' The own process name is given in upper case, along with a name no process has. After
        ' duplicates are removed, only the real name remains: the match ignores case and unknown
        ' names are dropped.
        Assert.Equal({own}, um.CheckProcess(New List(Of String) From {own.ToUpper(), "no-such-process"}).Distinct().ToArray())
        Dim local As New File_Table()
        um.LoadFileTableFromComputer(local, ut.PathAssembly())
        Dim lowLevel = local.Select("FileName='LowLevel.dll'")
        Assert.Single(lowLevel)
        ' LowLevel.dll's row, read from the assembly folder, carries the version of the LowLevel
        ' assembly that is loaded.
        Assert.Equal(Reflection.Assembly.GetAssembly(GetType(ut)).GetName().Version.ToString(), lowLevel(0).FileVersion)
    End Sub
End Class

' LoaderConfig.xml lies beside LowLevel.dll and is shared by every test that reads it: such tests
' join this collection so that they do not run at the same time.
<Collection("LoaderConfig.xml")>
Public Class LowLevelLoaderConfigTests
    <Fact>
    Public Sub LoaderConfigIsCreatedWhenMissingAndKeepsItsValues()
        Dim file = Path.Combine(ut.PathAssembly(), "LoaderConfig.xml")
        ' The file is deleted first so the constructor must create it, and deleted again at the
        ' end so no file is left behind.
        IO.File.Delete(file)
        Try
            Dim cfg As New LoaderConfig()
            Assert.Equal(enumLanguage.english, cfg.idLanguage)
            Assert.True(IO.File.Exists(file))
            cfg.idLanguage = enumLanguage.french
            cfg.cdKeyLocalID = "KEY-1"
            ' A second instance reading the same file shows that the setters write through to
            ' LoaderConfig.xml.
            Dim again As New LoaderConfig()
            Assert.Equal(enumLanguage.french, again.idLanguage)
            Assert.Equal("KEY-1", again.ConfigRow.cdKeyLocalID)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class

''' <summary>
''' DisableParallelization keeps this collection from running alongside any other test collection.
''' </summary>
<CollectionDefinition("Alone", DisableParallelization:=True)>
Public Class AloneCollection
End Class
