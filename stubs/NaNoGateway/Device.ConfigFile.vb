' Gateway stand-in, the part LoadConfigFile needs beyond the other areas (Device.vb tells how the
' parts add commands): the GD read in decimal form that the legacy .cwt path sends before it sets
' the clock. "<GDD<address, 6 hex>,<count, 6 decimal>" answers each byte of the device memory as
' 3 decimal digits, then "<" as the GDH replies do: "<GDD00002B,000001" -> "GDD:015<".
Partial Public Class Device
    Function ReadMemoryDecimal(command As String) As String
        Dim address = Convert.ToInt32(Mid(command, 5, 6), 16)
        Return "GDD:" & String.Concat(Enumerable.Range(address, CInt(Mid(command, 12, 6))).Select(Function(i) Memory(i).ToString("000"))) & "<"
    End Function
End Class
