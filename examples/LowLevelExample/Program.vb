' Example caller of LowLevel: enciphers a text, reads it back and builds a device reading packet.
Module Program
    Sub Main()
        Dim text = "NaNo gateway 42"
        Dim enc As New Encryption()
        Dim coded = enc.Cripto(text, 0, 200)
        ' The ciphertext holds control characters, so it is printed as character codes.
        Console.WriteLine("Enciphered: " & String.Join(" ", coded.Select(Function(c) AscW(c).ToString("X2"))))
        Console.WriteLine("Deciphered: " & enc.Decripto(coded, 0, 200))

        Dim reading As New Protocol_2x_Data With {.TagCode = "1234", .DateEvent = New Date(2024, 3, 5, 7, 8, 0)}
        Dim packet = New Protocol_2x().BuildPacket("123456789012345", enum2xProt_DataType.Reading, 5, False, False, "+390000000000", "127.0.0.1", reading)
        Console.WriteLine("Packet:     " & packet.TrimEnd())
    End Sub
End Module
