''' <summary>
''' Applies a reversible, position-dependent substitution cipher to single characters, and wraps it
''' for every string cell of a DataSet and for query text. Cripto and Decripto both refill the eight
''' tables through PopolaMatrici on each call. Cripto picks a table from the band the character's
''' code falls in, while Decripto searches the tables in order using the band bounds stored in
''' matrParameter. Offst and Prd must be the same on both sides, and every wrapper here fixes them
''' at 0 and 200.
''' </summary>
Public Class Encryption
    ' mix con numen
    Private matr0 As Integer()
    Private matr1 As Integer()
    Private matr2 As Integer()
    Private matr3 As Integer()
    ' mix senza numeri
    Private matr4 As Integer()
    Private matr5 As Integer()
    Private matr6 As Integer()

    ' mix con i potenziali caratteri presenti in una query
    Private matr7 As Integer()

    ' contiene gli estremi dei blocchi che contengono caratteri simili
    Private matrParameter As Integer()


    ''' <summary>
    ''' Only sizes the tables; their contents come from PopolaMatrici, which runs at the start of
    ''' every Cripto and Decripto call.
    ''' </summary>
    Public Sub New()

        ' Upper bounds are one less than each table's length: 12, 19, 3, 27, 26, 6, 26 and 133
        ' entries. These are the Mod divisors Cripto uses and the hi minus lo widths in
        ' matrParameter.
        ReDim matr0(11)
        ReDim matr1(18)
        ReDim matr2(2)
        ReDim matr3(26)
        ReDim matr4(25)
        ReDim matr5(5)
        ReDim matr6(25)
        ReDim matr7(132)

        'parametri
        ReDim matrParameter(15)

    End Sub

    'function for decrypting a string
    Public Function Decripto(strToDecrypt As String, Offst As Integer, Prd As Integer) As String

        Dim i As Integer
        Dim strDecripto As String
        Dim matr As Integer() = Nothing

        Dim j As Integer
        Dim z, k As Integer

        Dim finded As Integer


        Dim strTemp As String = ""

        ' Refilling here means Decripto works even when Cripto was never called on this instance.
        PopolaMatrici()


        strDecripto = strToDecrypt


        strTemp = ""


        ' j is zero-based here but one-based in Cripto, so j * Prd equals Cripto's (j - 1) * Prd
        ' for the same character. An empty input returns an empty string.
        For j = 0 To Len(strToDecrypt) - 1

            finded = 0
            ' Cripto copies these four codes unchanged, and no table ever produces them, so they
            ' pass straight through again.
            If Asc(Mid(strToDecrypt, j + 1, 1)) = 36 Or Asc(Mid(strToDecrypt, j + 1, 1)) = 64 _
              Or Asc(Mid(strToDecrypt, j + 1, 1)) = 0 Or Asc(Mid(strToDecrypt, j + 1, 1)) = 13 Then
                strTemp = strTemp & Mid(strToDecrypt, j + 1, 1)
            Else

                ' Tries the tables in order and stops at the first match, so the tables must keep
                ' their output codes distinct from one another. An encrypted code found in no
                ' table is dropped from the result.
                For i = 0 To 7

                    ' ricopio la matrice nel vettore
                    If i = 0 Then
                        ' Copies table i into matr so the search below can index one array
                        ' whatever the table.
                        Erase matr
                        ReDim matr(UBound(matr0))
                        For k = 0 To UBound(matr)
                            matr(k) = matr0(k)
                        Next k
                    ElseIf i = 1 Then
                        Erase matr
                        ReDim matr(UBound(matr1))
                        For k = 0 To UBound(matr)
                            matr(k) = matr1(k)
                        Next k
                    ElseIf i = 2 Then
                        Erase matr
                        ReDim matr(UBound(matr2))
                        For k = 0 To UBound(matr)
                            matr(k) = matr2(k)
                        Next k
                    ElseIf i = 3 Then
                        Erase matr
                        ReDim matr(UBound(matr3))
                        For k = 0 To UBound(matr)
                            matr(k) = matr3(k)
                        Next k
                    ElseIf i = 4 Then
                        Erase matr
                        ReDim matr(UBound(matr4))
                        For k = 0 To UBound(matr)
                            matr(k) = matr4(k)
                        Next k
                    ElseIf i = 5 Then
                        Erase matr
                        ReDim matr(UBound(matr5))
                        For k = 0 To UBound(matr)
                            matr(k) = matr5(k)
                        Next k
                    ElseIf i = 6 Then
                        Erase matr
                        ReDim matr(UBound(matr6))
                        For k = 0 To UBound(matr)
                            matr(k) = matr6(k)
                        Next k
                    ElseIf i = 7 Then
                        Erase matr
                        ReDim matr(UBound(matr7))
                        For k = 0 To UBound(matr)
                            matr(k) = matr7(k)
                        Next k
                    End If
                    ' cerco il carattere nella matrice

                    For z = matrParameter(2 * i) To matrParameter(2 * i + 1)

                        ' Replays Cripto's index for each candidate plaintext code z in band i.
                        ' With Offst 0, Prd 200 and j = 1, candidate 'A' (65) gives (200 + 65 -
                        ' 65) Mod 26 = 18, and matr4(18) is 'l', so an 'l' in second position
                        ' decrypts to 'A'. z = hi yields the same index as z = lo, so lo is always
                        ' matched first.
                        If matr((Offst + (j * Prd) + z - matrParameter(2 * i)) Mod (matrParameter(2 * i + 1) - matrParameter(2 * i)) _
                        ) = Asc(Mid(strToDecrypt, j + 1, 1)) Then
                            strTemp = strTemp & Chr(z)
                            finded = 1

                            GoTo next_j
                        End If

                    Next z


                    If finded = 1 Then GoTo next_j

                Next i

            End If

next_j:
        Next j

        strDecripto = strTemp

        Decripto = strDecripto


    End Function

    'function for crypting a string

    Public Function Cripto(strToCrypt As String, Offst As Integer, Prd As Integer) As String

        Dim j As Integer
        Dim strCripto As String


        Dim ch As Integer

        Dim strTemp As String = ""


        PopolaMatrici()

        strCripto = strToCrypt


        strTemp = ""

        ' Each code is shifted by Offst plus Prd times its position before lookup, so repeated
        ' characters encrypt differently. With Offst 0 and Prd 200, "AA" becomes "ul": matr4(0)
        ' first, then matr4(200 Mod 26 = 18).
        For j = 1 To Len(strToCrypt)

            ' Offst and Prd must not be negative, since a negative ch would give a negative Mod
            ' result and an out-of-range index.
            ch = Offst + ((j - 1) * Prd) + Asc(Mid(strToCrypt, j, 1))

            If Asc(Mid(strToCrypt, j, 1)) = 36 Or Asc(Mid(strToCrypt, j, 1)) = 64 _
              Or Asc(Mid(strToCrypt, j, 1)) = 0 Or Asc(Mid(strToCrypt, j, 1)) = 13 Then
                strTemp = strTemp & Mid(strToCrypt, j, 1)
            ElseIf Asc(Mid(strToCrypt, j, 1)) < 13 Then
                ' Each branch subtracts its band's lowest code before taking Mod of the band
                ' width, which keeps the index inside that table. These bands are the same lo/hi
                ' pairs that Decripto reads from matrParameter.
                strTemp = strTemp & Chr(matr0((ch - 1) Mod 12))
            ElseIf Asc(Mid(strToCrypt, j, 1)) > 13 And Asc(Mid(strToCrypt, j, 1)) < 33 Then
                ' -1 = - reminder modulo
                strTemp = strTemp & Chr(matr1((ch - 14) Mod 19))
            ElseIf Asc(Mid(strToCrypt, j, 1)) = 33 Or Asc(Mid(strToCrypt, j, 1)) = 34 Or Asc(Mid(strToCrypt, j, 1)) = 35 Then
                strTemp = strTemp & Chr(matr2((ch - 33) Mod 3))
            ElseIf Asc(Mid(strToCrypt, j, 1)) > 36 And Asc(Mid(strToCrypt, j, 1)) < 64 Then
                strTemp = strTemp & Chr(matr3((ch - 37) Mod 27))
            ElseIf Asc(Mid(strToCrypt, j, 1)) > 64 And Asc(Mid(strToCrypt, j, 1)) < 91 Then
                strTemp = strTemp & Chr(matr4((ch - 65) Mod 26))
            ElseIf Asc(Mid(strToCrypt, j, 1)) > 90 And Asc(Mid(strToCrypt, j, 1)) < 97 Then
                strTemp = strTemp & Chr(matr5((ch - 91) Mod 6))
            ElseIf Asc(Mid(strToCrypt, j, 1)) > 96 And Asc(Mid(strToCrypt, j, 1)) < 123 Then
                strTemp = strTemp & Chr(matr6((ch - 97) Mod 26))
            Else
                ' Every code from 123 up lands here, and matr7 maps it onto codes 255 down to 123.
                strTemp = strTemp & Chr(matr7((ch - 123) Mod 133))
            End If
        Next j

        ' ritorno la stringa criptata
        strCripto = strTemp

        Cripto = strCripto

    End Function

    ' popola le matrici con i caratteri che vado a coinvolgere nella codifica
    Private Sub PopolaMatrici()

        Dim i As Integer

        ' matrice di conversione
        matr0(0) = Asc(" ")
        ' matr0 holds the space and codes 31 down to 21, so control codes 1 to 12 encrypt to other
        ' control codes or a space.
        matr0(1) = 31
        matr0(2) = 30
        matr0(3) = 29
        matr0(4) = 28
        matr0(5) = 27
        matr0(6) = 26
        matr0(7) = 25
        matr0(8) = 24
        matr0(9) = 23
        matr0(10) = 22
        matr0(11) = 21
        ' 13 is left out so encryption never emits a carriage return, which Decripto would pass
        ' through instead of decoding.
        matr1(0) = 19
        matr1(1) = 18
        matr1(2) = 17
        matr1(3) = 16
        matr1(4) = 15
        matr1(5) = 14
        matr1(6) = 20
        matr1(7) = 12
        matr1(8) = 11
        matr1(9) = 10
        matr1(10) = 9
        matr1(11) = 8
        matr1(12) = 7
        matr1(13) = 6
        matr1(14) = 5
        matr1(15) = 4
        matr1(16) = 3
        matr1(17) = 2
        matr1(18) = 1
        matr2(0) = Asc("1")
        matr2(1) = Asc("2")
        matr2(2) = Asc("3")
        matr3(0) = Asc("4")
        matr3(1) = Asc("5")
        matr3(2) = Asc("6")
        matr3(3) = Asc("7")
        matr3(4) = Asc("8")
        matr3(5) = Asc("9")
        matr3(6) = Asc("0")

        ' Letters are spread across matr3, matr4 and matr6 in alternating case, and each letter
        ' code appears in only one of them, which keeps Decripto's first-match search unambiguous.
        matr3(7) = Asc("a")
        matr3(8) = CInt(Asc("B"))
        matr3(9) = Asc("c")
        matr3(10) = CInt(Asc("D"))
        matr3(11) = Asc("e")
        matr3(12) = CInt(Asc("F"))
        matr3(13) = Asc("g")
        matr3(14) = CInt(Asc("H"))
        matr3(15) = Asc("i")
        matr3(16) = CInt(Asc("J"))
        matr3(17) = Asc("k")
        matr3(18) = CInt(Asc("L"))
        matr3(19) = Asc("m")
        matr3(20) = CInt(Asc("N"))
        matr3(21) = Asc("o")
        matr3(22) = CInt(Asc("P"))
        matr3(23) = Asc("q")
        matr3(24) = CInt(Asc("R"))
        matr3(25) = Asc("s")
        matr3(26) = CInt(Asc("T"))
        ' nuova matrice
        matr4(0) = Asc("u")
        matr4(1) = CInt(Asc("V"))
        matr4(2) = Asc("w")
        matr4(3) = CInt(Asc("X"))
        matr4(4) = Asc("y")
        matr4(5) = CInt(Asc("Z"))
        matr4(6) = Asc("'")
        matr4(7) = CInt(Asc("A"))
        matr4(8) = Asc("b")
        matr4(9) = CInt(Asc("C"))
        matr4(10) = Asc("d")
        matr4(11) = CInt(Asc("E"))
        matr4(12) = Asc("f")
        matr4(13) = CInt(Asc("G"))
        matr4(14) = Asc("h")
        matr4(15) = CInt(Asc("I"))
        matr4(16) = Asc("j")
        matr4(17) = CInt(Asc("K"))
        matr4(18) = Asc("l")
        matr4(19) = CInt(Asc("M"))
        matr4(20) = Asc("n")
        matr4(21) = CInt(Asc("O"))
        matr4(22) = Asc("p")
        matr4(23) = CInt(Asc("Q"))
        matr4(24) = Asc("r")
        matr4(25) = CInt(Asc("S"))
        ' nuova matrice
        matr5(0) = Asc("`")
        matr5(1) = Asc("_")
        matr5(2) = Asc("^")
        matr5(3) = Asc("]")
        matr5(4) = Asc("\")
        matr5(5) = Asc("[")
        ' nuova matrice
        matr6(0) = Asc("t")
        matr6(1) = CInt(Asc("U"))
        matr6(2) = Asc("v")
        matr6(3) = CInt(Asc("W"))
        matr6(4) = Asc("x")
        matr6(5) = CInt(Asc("Y"))
        matr6(6) = Asc("z")
        matr6(7) = Asc(":")
        matr6(8) = Asc("?")
        matr6(9) = Asc(";")
        matr6(10) = Asc(">")
        matr6(11) = Asc("<")
        matr6(12) = Asc("=")
        matr6(13) = Asc("!")
        matr6(14) = Asc("""")
        matr6(15) = Asc("#")
        matr6(16) = Asc("(")
        matr6(17) = Asc("*")
        matr6(18) = Asc(")")
        matr6(19) = Asc("+")
        matr6(20) = Asc(",")
        matr6(21) = Asc("-")
        matr6(22) = Asc(".")
        matr6(23) = Asc("/")
        matr6(24) = Asc("%")
        matr6(25) = Asc("&")

        ' popolo la matrice che contiene i caratteri utilizzati nella definizione delel query
        For i = 0 To 132

            ' Fills indices 0 to 132 with 255 down to 123.
            matr7(i) = 255 - i

        Next i

        ' popolo le matrici dei parametri
        matrParameter(0) = 1
        ' Lowest and highest code of each band, read by Decripto at 2*i and 2*i+1. Highest minus
        ' lowest must equal the table's length, as 13 - 1 = 12 for matr0.
        matrParameter(1) = 13

        matrParameter(2) = 14
        matrParameter(3) = 33

        matrParameter(4) = 33
        matrParameter(5) = 36

        matrParameter(6) = 37
        matrParameter(7) = 64

        matrParameter(8) = 65
        matrParameter(9) = 91

        matrParameter(10) = 91
        matrParameter(11) = 97

        matrParameter(12) = 97
        matrParameter(13) = 123

        matrParameter(14) = 123
        matrParameter(15) = 256

    End Sub

    'function for crypting a dataset
    Public Sub DataSetCrypt(ByRef ds As DataSet)

        Dim dt As DataTable, dr As DataRow
        Dim i As Integer

        ' Replaces each String cell of every table and row with its Cripto form using Offst 0 and
        ' Prd 200, matching DataSetDeCrypt. Cells of other types, DBNull included, are left as
        ' they are. Writing a cell moves an Unchanged row to Modified.
        For Each dt In ds.Tables

            For Each dr In dt.Rows

                For i = 0 To dt.Columns.Count - 1

                    If TypeOf dr(i) Is String Then
                        If dr(i) IsNot DBNull.Value Then
                            dr(i) = Cripto(dr(i), 0, 200)
                        End If
                    End If

                Next i

            Next dr

        Next dt

    End Sub

    'function for decrypting a dataset
    Public Sub DataSetDeCrypt(ByRef ds As DataSet)

        Dim dt As DataTable, dr As DataRow
        Dim i As Integer

        ' Reverses DataSetCrypt with the same fixed Offst 0 and Prd 200; text encrypted with other
        ' parameters will not decode correctly.
        For Each dt In ds.Tables

            For Each dr In dt.Rows

                For i = 0 To dt.Columns.Count - 1

                    If TypeOf dr(i) Is String Then
                        If dr(i) IsNot DBNull.Value Then
                            dr(i) = Decripto(dr(i), 0, 200)
                        End If
                    End If

                Next i

            Next dr

        Next dt

    End Sub

    'function for crypting a query sent to the web server
    Public Function QueryCrypt(q As String) As String

        ' Uses the same Offst 0 and Prd 200 as QueryDeCrypt.
        Dim temp As String = Cripto(q, 0, 200)
        Dim rnd As New Random
        Dim result As String = ""
        Dim i As Integer

        ' Prepends ten random digits. Random.Next excludes its upper bound, so they run from '0'
        ' to '8'. QueryDeCrypt strips exactly ten characters, so both counts must stay equal.
        For i = 1 To 10
            result = result & Chr(rnd.Next(48, 57))
        Next i

        Return result & temp

    End Function

    'function for decrypting a query sent to the web server
    Public Function QueryDeCrypt(q As String) As String


        ' Discards the ten-character prefix unread; Substring throws when q is shorter than ten
        ' characters.
        Dim temp As String = q.Substring(10)
        Dim result As String = Decripto(temp, 0, 200)

        Return result

    End Function

End Class
