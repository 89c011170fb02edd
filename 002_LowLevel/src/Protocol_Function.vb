' Shared helpers for the packet builders: coordinate and firmware encoders, a number parser that
' accepts either decimal separator, and a one-character checksum. Every builder appends the result
' of calcolachecksumString. calcolachecksum checks a received string whose last character is that
' checksum, using the same lookup string.
Imports System.Globalization


Public Class Protocol_Function
    Public Shared Function ConvertLatitudeStandardHexFormat(ByVal s As String) As String
        If s.Trim = "" Then Return "B0000000"

        Try
            ' The value is shifted by 90 and scaled to millionths. "45.5" gives 135500000 =
            ' "81390E0", padded to "081390E0".
            Return Hex((StringToDouble(s) + 90) * 1000000).PadLeft(8, "0"C).Substring(0, 8)
        Catch ex As Exception
            Return "B0000000"
        End Try
    End Function

    Public Shared Function ConvertLongitudeStandardHexFormat(ByVal s As String) As String
        Try
            ' Any failure, including an empty string that CDbl rejects, gives "00000000".
            Return Hex((StringToDouble(s) + 180) * 1000000).PadLeft(8, "0"C).Substring(0, 8)
        Catch ex As Exception
            Return "00000000"
        End Try
    End Function

    Public Shared Function StringToDouble(ByVal s As String) As Double
        ' Both separators become the current culture's one before CDbl, so "12,5" and "12.5" parse
        ' alike.
        If NumberFormatInfo.CurrentInfo.NumberDecimalSeparator.ToString = "." Then
            s = s.Replace(",", ".")
        Else
            s = s.Replace(".", ",")
        End If
        Return CDbl(s)
    End Function

    Public Shared Function calcolachecksum(ByVal stringa As String) As Boolean
        Dim v As String = "0Pp!1AQaq""2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy" + vbLf + "*:JZjz+;Kk,<Ll" + vbCr + "-=Mm.>Nn/?Oo"
        Dim p As Integer
        Dim check As Integer
        Dim stringriceved As Integer

        p = 0
        check = 0
        stringriceved = stringa.Length

        ' Sums the character codes of all but the last character, which is the received checksum.
        For count As Integer = 0 To stringriceved - 2
            p = Asc(stringa.Substring(count, 1))
            check = check + p
        Next

        check = check Mod &H100

        If v.Substring(check Mod (v.Length), 1) = stringa.Substring(stringriceved - 1, 1) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function calcolachecksumString(ByVal stringa As String) As String
        Dim v As String = "0Pp!1AQaq""2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy" + vbLf + "*:JZjz+;Kk,<Ll" + vbCr + "-=Mm.>Nn/?Oo"
        Dim p As Integer
        Dim check As Integer

        check = 0

        For count As Integer = 0 To stringa.Length - 1
            p = Asc(stringa.Substring(count, 1))
            check = check + p
        Next

        check = check Mod &H100

        ' Takes the sum mod 256, then mod the table length, to pick one table character. Empty
        ' input sums to 0 and returns the first character.
        Return v.Substring(check Mod (v.Length), 1)
    End Function

    Public Shared Function calcolaFW(ByVal fw As String) As String
        Try
            Dim fwSplitted() As String = fw.Split(".")
            Dim versio As Integer
            Dim revision As Integer

            versio = CInt(fwSplitted(0))
            revision = CInt(fwSplitted(1))

            If versio > 77 Then versio = 77 'se >77 setta a 77
            If revision > 77 Then revision = 77 'se >77 setta a 77

            versio = versio + 50
            revision = revision + 50

            ' After clamping, both parts are offset by 50, so "2.3" gives Chr(52) & Chr(53) =
            ' "45". Input without a second part falls to the catch and returns "00".
            Return Chr(versio) & Chr(revision)
        Catch ex As Exception
            Return "00"
        End Try
    End Function

End Class
