Imports LowLevel

' The licence checks stay in force: every key here is made so that it is refused.
<Collection("LoaderConfig.xml")>
Public Class LicenceTests
    Private Shared Function OtherMachine() As String
        Return If(ut.MyComputerLocalID() = "0000000001", "0000000002", "0000000001")
    End Function

    ' The eighth character of the first part is not the checksum of the seven before it.
    Private Shared Function ActivationKeyWithWrongChecksum(ByVal prefix As String) As String
        Return New SofwareActivationBase().ActivationKeyCrypto(prefix & "AAAAAA", "AAAAAAAA", "AAAAAAAA", OtherMachine())
    End Function

    <Fact>
    Public Sub SofwareActivationRefusesTheKeyInLoaderConfig()
        Dim loader As New LoaderConfig()
        loader.cdKeyLocalID = ""
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivation().SoftwareActivationStatus())
        loader.cdKeyLocalID = ActivationKeyWithWrongChecksum("RS")
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivation().SoftwareActivationStatus())
    End Sub

    <Fact>
    Public Sub SuitesRefuseAMissingKeyAndAWrongChecksum()
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuite().SoftwareActivationStatus(""))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuite().SoftwareActivationStatus(ActivationKeyWithWrongChecksum("SU")))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuiteWeb().SoftwareActivationStatus(""))
        Assert.Equal(enumSoftwareActivationStatus.CdKeyNotValid, New SofwareActivationSuiteWeb().SoftwareActivationStatus(ActivationKeyWithWrongChecksum("SW")))
    End Sub

    <Fact>
    Public Sub WebCalRefusesMalformedLicencesAndAnotherMachinesKey()
        Dim cal As New WebCal()
        Assert.Equal(-1, cal.CheckWebLicIsGood("WWW"))
        Assert.Equal(-1, cal.CheckWebLicIsGood(New String("X"c, 25), False))
        Dim webKey As String = "WWW" & New String("S"c, 22)
        Assert.Equal(WebCal.enumWebCalActivationStatus.NotValid, cal.CheckData(webKey, cal.ActivationKeyCrypto(webKey, OtherMachine())))
        Assert.False(cal.CheckWebUserChecksumIsGood("user", "pwd", 1, 0))
    End Sub

    <Fact>
    Public Sub AssistanceRefusesAKeyWithAWrongChecksum()
        Assert.False(New Assistance().HelpWebSerialNumberIsValid("SW" & New String("A"c, 14)))
    End Sub
End Class
