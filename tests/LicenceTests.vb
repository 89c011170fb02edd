Imports LowLevel

' The licence checks stay in force: every refusal here takes an empty, malformed or made-up key;
' no test calls a function that makes a key.
<Collection("LoaderConfig.xml")>
Public Class LicenceTests
    Const MadeUpKey As String = "RS7Q-K2MX-9WLT-4HBN"

    <Fact>
    Public Sub SofwareActivationRefusesTheKeyInLoaderConfig()
        Dim loader As New LoaderConfig()
        ' The key is set through LoaderConfig, which another test shows a new instance reads back
        ' from the shared LoaderConfig.xml; hence this class's collection. Each SofwareActivation
        ' is built only after its key is set.
        loader.cdKeyLocalID = ""
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivation().SoftwareActivationStatus())
        loader.cdKeyLocalID = MadeUpKey
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivation().SoftwareActivationStatus())
    End Sub

    <Fact>
    Public Sub SuitesRefuseAMissingKeyAndAMadeUpKey()
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuite().SoftwareActivationStatus(""))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuite().SoftwareActivationStatus(MadeUpKey))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuiteWeb().SoftwareActivationStatus(""))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuiteWeb().SoftwareActivationStatus(MadeUpKey))
    End Sub

    <Fact>
    Public Sub WebCalRefusesMalformedLicencesAndAMadeUpKey()
        Dim cal As New WebCal()
        ' CheckWebLicIsGood is expected to give -1 both for a three-character licence and for 25
        ' copies of one letter with the second argument False.
        Assert.Equal(-1, cal.CheckWebLicIsGood("WWW"))
        Assert.Equal(-1, cal.CheckWebLicIsGood(New String("X"c, 25), False))
        ' webKey keeps the WWW start and the 25-character length of the licence above; paired with
        ' the made-up key, CheckData must answer NotValid.
        Dim webKey As String = "WWW" & New String("S"c, 22)
        Assert.Equal(WebCal.enumWebCalActivationStatus.NotValid, cal.CheckData(webKey, MadeUpKey))
        Assert.False(cal.CheckWebUserChecksumIsGood("user", "pwd", 1, 0))
    End Sub

    <Fact>
    Public Sub AssistanceRefusesAKeyWithAWrongChecksum()
        ' The key is SW followed by 14 letters, 16 characters in all, and must fail
        ' HelpWebSerialNumberIsValid.
        Assert.False(New Assistance().HelpWebSerialNumberIsValid("SW" & New String("A"c, 14)))
    End Sub
End Class
