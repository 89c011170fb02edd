''' <summary>
''' Checks a 16-character assistance key that starts with "SW" and ends in a checksum character,
''' then decodes an expiry month and year from it using a 36-symbol table.
''' HelpWebSerialNumberIsValid is the only entry point. It writes the first day of the month after
''' expiry into m_exipireDate and sets m_isExpired when that month has passed. The two read-only
''' properties expose those fields afterwards, so they hold meaningful values only after a call. A
''' later call never sets m_isExpired back to False.
''' </summary>
Public Class Assistance
    ''' <summary>
    ''' Receives the decoded date converted to text. It stays empty when validation stops before a
    ''' valid month is decoded.
    ''' </summary>
    Private m_exipireDate As String = ""
    Private m_isExpired As Boolean = false

    ''' <summary>
    ''' Returns True only when the length, prefix, checksum and month name all pass and the decoded
    ''' month has not ended relative to Now. Characters are handled through their index in
    ''' PosizioneLettere. A character missing from the table adds nothing to the checksum sum and
    ''' decodes as index 0.
    ''' </summary>
    Public Function HelpWebSerialNumberIsValid(KeyAssistenza As String) As Boolean

        '                            0    1    2    3    4    5    6    7    8    9    10   11   12   13   14   15   16   17   18   19   20   21   22   23   24   25   26   27   28   29   30   31   32   33   34   35
        Dim PosizioneLettere() As String _
                             = {"T", "I", "3", "G", "A", "Y", "9", "N", "7", "Q", "6", "F", "S", "X", "M", "B", "Z", "R", "H", "D", "J", "4", "P", "C", "W", "U", "0", "K", "2", "8", "E", "5", "O", "1", "L", "V"}

        HelpWebSerialNumberIsValid = False
        If KeyAssistenza = "" Then
            HelpWebSerialNumberIsValid = False 'assistance key vuoto
            Exit Function
        End If

        ' Exactly 16 characters are required: the 'SW' prefix, thirteen payload characters and the
        ' check character at position 16.
        If Len(KeyAssistenza) <> 16 Then
            HelpWebSerialNumberIsValid = False
            Exit Function
        End If

        If Not Mid(KeyAssistenza, 1, 2) = "SW" Then
            HelpWebSerialNumberIsValid = False
            Exit Function
        End If

        Dim Chiave_1 As Integer = 0
        Dim Chiave_2 As Integer = 0
        Dim Chiave_3 As Integer = 0

        Dim ChiaveLocale_1 As Integer = 0
        Dim ChiaveLocale_2 As Integer = 0
        Dim ChiaveLocale_3 As Integer = 0
        Dim ChiaveLocale_4 As Integer = 0

        Dim ChiaveLocale_4_Anno As Integer = 0

        Dim i As Integer = 0
        Dim Posizione As Integer = 0
        Dim MeseLoc As Integer = 0
        Dim Anno1997 As String = ""
        Dim Mese3Lettere As String = ""
        Dim A, S, T, U, W, X, Y, Q, Checksum As String
        A = ""
        W = ""
        X = ""
        Y = ""
        U = ""

        MeseLoc = 0

        ' Mid is 1-based. S, T and U (positions 8, 11, 13) act as offsets: A, W and X minus S, T
        ' and U give the three month letters. Y minus S and Q minus T give the two year
        ' characters.
        S = Mid(KeyAssistenza, 8, 1)
        T = Mid(KeyAssistenza, 11, 1)
        U = Mid(KeyAssistenza, 13, 1)
        A = Mid(KeyAssistenza, 14, 1)
        W = Mid(KeyAssistenza, 9, 1)
        X = Mid(KeyAssistenza, 12, 1)
        Y = Mid(KeyAssistenza, 15, 1)
        Q = Mid(KeyAssistenza, 10, 1)

        Checksum = Mid(KeyAssistenza, 16, 1)

        Posizione = 0
        'Costruzione del times casuale @ aleatorio
        For i = 1 To 15 'scansione dei 15 caratteri
            For k = 0 To 35 'ciclo di scasione dei caratteri
                If PosizioneLettere(k) = Mid(KeyAssistenza, i, 1) Then
                    Posizione = Posizione + k 'seleziono i caratteri j-esimi e li aggiungo
                End If
            Next k
        Next i

        ' The checksum is the sum of the table indices of characters 1 to 15, prefix included,
        ' taken mod 36. For example, an index sum of 400 gives 400 Mod 36 = 4, so position 16 must
        ' hold PosizioneLettere(4).
        Posizione = Posizione Mod 36

        Checksum = PosizioneLettere(Posizione)
        If Not Mid(KeyAssistenza, 16, 1) = Checksum Then
            HelpWebSerialNumberIsValid = False 'checksum non corrispondenti
            Exit Function
        End If


        Chiave_1 = 0
        Chiave_2 = 0
        Chiave_3 = 0
        ChiaveLocale_1 = 0
        ChiaveLocale_2 = 0
        ChiaveLocale_3 = 0
        ChiaveLocale_4 = 0
        ChiaveLocale_4_Anno = 0

        ' The table entries are distinct, so each variable receives exactly one matching index, or
        ' stays 0 if its character is absent.
        For i = 0 To 35 'scansione per la codifica
            If PosizioneLettere(i) = A Then
                Chiave_1 = i
            End If
            If PosizioneLettere(i) = W Then
                Chiave_2 = i
            End If
            If PosizioneLettere(i) = X Then
                Chiave_3 = i
            End If
            If PosizioneLettere(i) = Y Then
                ChiaveLocale_3 = i
            End If
            If PosizioneLettere(i) = Q Then
                ChiaveLocale_4_Anno = i
            End If

            If PosizioneLettere(i) = S Then
                ChiaveLocale_1 = i
            End If
            If PosizioneLettere(i) = T Then
                ChiaveLocale_2 = i
            End If
            If PosizioneLettere(i) = U Then
                ChiaveLocale_4 = i
            End If
        Next

        ' Subtraction modulo 36. Both indices lie in 0..35, so the difference is in -35..35 and
        ' adding 36 once is enough. For example, 3 minus 10 gives -7, which becomes 29.
        Chiave_1 = Chiave_1 - ChiaveLocale_1
        If Chiave_1 < 0 Then
            Chiave_1 = Chiave_1 + 36
        End If

        Chiave_2 = Chiave_2 - ChiaveLocale_2
        If Chiave_2 < 0 Then
            Chiave_2 = Chiave_2 + 36
        End If

        Chiave_3 = Chiave_3 - ChiaveLocale_4
        If Chiave_3 < 0 Then
            Chiave_3 = Chiave_3 + 36
        End If


        ChiaveLocale_3 = ChiaveLocale_3 - ChiaveLocale_1
        If ChiaveLocale_3 < 0 Then
            ChiaveLocale_3 = ChiaveLocale_3 + 36
        End If

        ChiaveLocale_4_Anno = ChiaveLocale_4_Anno - ChiaveLocale_2
        If ChiaveLocale_4_Anno < 0 Then
            ChiaveLocale_4_Anno = ChiaveLocale_4_Anno + 36
        End If


        ' The three decoded characters must spell one of the English month abbreviations tested
        ' below, otherwise the function returns False.
        Mese3Lettere = PosizioneLettere(Chiave_1) & PosizioneLettere(Chiave_2) & PosizioneLettere(Chiave_3)

        Anno1997 = PosizioneLettere(ChiaveLocale_3) & PosizioneLettere(ChiaveLocale_4_Anno)
        ' Only two characters are decoded, so the year is always "20" followed by them. CInt
        ' throws if either character is a letter.
        Anno1997 = "20" & Anno1997
        If Mese3Lettere = "JAN" Then
            MeseLoc = 1
        ElseIf Mese3Lettere = "FEB" Then
            MeseLoc = 2
        ElseIf Mese3Lettere = "MAR" Then
            MeseLoc = 3
        ElseIf Mese3Lettere = "APR" Then
            MeseLoc = 4
        ElseIf Mese3Lettere = "MAY" Then
            MeseLoc = 5
        ElseIf Mese3Lettere = "JUN" Then
            MeseLoc = 6
        ElseIf Mese3Lettere = "JUL" Then
            MeseLoc = 7
        ElseIf Mese3Lettere = "AUG" Then
            MeseLoc = 8
        ElseIf Mese3Lettere = "SEP" Then
            MeseLoc = 9
        ElseIf Mese3Lettere = "OCT" Then
            MeseLoc = 10
        ElseIf Mese3Lettere = "NOV" Then
            MeseLoc = 11
        ElseIf Mese3Lettere = "DEC" Then
            MeseLoc = 12
        Else
            Return False
        End If

        ' Stores the first day of the following month. DEC in year Y rolls over to January 1 of
        ' Y+1.
        Dim Data As Date
        If MeseLoc = 12 Then
            Data = New Date(CInt(Anno1997) + 1, 1, 1)
        Else
            Data = New Date(CInt(Anno1997), MeseLoc + 1, 1)
        End If

        m_exipireDate = Data
        ' The key stays valid through the whole decoded month. It counts as expired only when the
        ' current year is later, or the year is the same and the current month is later.
        If Year(Now) > CInt(Anno1997) Then

            HelpWebSerialNumberIsValid = False
            m_isExpired = True
            Exit Function

        ElseIf Year(Now) = CInt(Anno1997) AndAlso Month(Now) > MeseLoc Then
            HelpWebSerialNumberIsValid = False
            m_isExpired = True
            Exit Function
        End If

        ' Reached only when the expiry month is the current month or later. m_isExpired is left as
        ' it was.
        HelpWebSerialNumberIsValid = True

    End Function

    Public ReadOnly Property expireDate As String
        Get
            Return m_exipireDate
        End Get
    End Property

    Public ReadOnly Property isExpired As Boolean
        Get
            Return m_isExpired
        End Get
    End Property
End Class
