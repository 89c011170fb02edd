Imports LowLevel

Public Class WindowsFacilitiesTests
    <Fact>
    Public Sub LanguageManagerReadsTheIniFileOfItsLanguage()
        ' A fresh temporary folder keeps the test's ini files apart; it is removed with its
        ' contents in Finally.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Try
            File.WriteAllText(Path.Combine(dir, "lang_IT.INI"), "[TRANSLATIONS]" & vbCrLf & "@12@=dodici" & vbCrLf)
            File.WriteAllText(Path.Combine(dir, "lang_FR.INI"), "[TRANSLATIONS]" & vbCrLf & "@12@=douze" & vbCrLf)
            ' The English file puts the section name in other letter case, uses LF line ends and
            ' pads key and value with spaces. The @13@ entry lives in a different section.
            File.WriteAllText(Path.Combine(dir, "lang_EN.INI"), "[OTHER]" & vbCrLf & "@13@=other" & vbCrLf & "[Translations]" & vbLf & " @12@ = twelve, déjà " & vbLf)
            Assert.Equal("douze", New LanguageManager(enumLanguageMode.INIfile, enumLanguage.french, dir).GetString("@12@"))
            ' Languages without a file of their own read lang_EN.INI; an id missing from the section gives "".
            Dim english As New LanguageManager(enumLanguageMode.INIfile, enumLanguage.german, dir)
            ' The bare "12" still finds "@12@", and the value comes back trimmed, with the comma
            ' and accents kept.
            Assert.Equal("twelve, déjà", english.GetString("12"))
            Assert.Equal("", english.GetString("@13@"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub MyComputerLocalIDIsThisMachinesTenDigitID()
        Dim id As String = ut.MyComputerLocalID()
        Assert.Matches("^[0-9]{10}$", id)
        ' A second call gives the same ten digits.
        Assert.Equal(id, ut.MyComputerLocalID())
    End Sub
End Class
