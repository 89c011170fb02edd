Imports LowLevel

''' <summary>
''' Each Fact builds its own Encryption, so neither round trip depends on state left by the other.
''' </summary>
Public Class EncryptionTests
    <Fact>
    Public Sub CriptoThenDecriptoGivesTheTextBack()
        Dim enc As New Encryption()
        Dim text = "Hello, World! {|}~ 123 àèé"
        ' The text mixes punctuation, braces and accented letters, so each kind of character must
        ' come back through Decripto with the same offset and period.
        Dim coded = enc.Cripto(text, 17, 13)
        Assert.NotEqual(text, coded)
        Assert.Equal(text, enc.Decripto(coded, 17, 13))
    End Sub

    <Fact>
    Public Sub QueryCryptThenQueryDeCryptGivesTheQueryBack()
        Dim enc As New Encryption()
        Dim q = "SELECT * FROM T WHERE A='x'"
        Dim coded = enc.QueryCrypt(q)
        ' QueryCrypt is expected to add exactly ten characters: this 27-character query gives 37.
        Assert.Equal(q.Length + 10, coded.Length)
        Assert.Equal(q, enc.QueryDeCrypt(coded))
    End Sub
End Class
