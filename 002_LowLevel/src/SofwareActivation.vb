''' <summary>
''' Validates a three-part key and decodes an expiry month, an expiry year and a device allowance
''' from it, supplying the real CheckCDKey for the base class. SoftwareActivationStatus reads the
''' stored encoded activation string from LoaderConfig and decodes it into the inherited key fields.
''' It then hands those fields to the base CheckData, which calls back into CheckCDKey. CheckCDKey
''' runs SerialNumberIsValid, which writes through ByRef arguments directly into the inherited
''' m_MaxDevice, m_expiryDate and m_KeyExpired fields, so those properties show what the latest
''' check wrote.
''' </summary>
Public Class SofwareActivation
    Inherits SofwareActivationBase


    ''' <summary>
    ''' A failed check is reported as PeriodExpired only if m_KeyExpired is True.
    ''' SerialNumberIsValid sets that flag on its two expiry branches.
    ''' </summary>
    Public Overrides Function CheckCDKey(cdKey1 As String, cdKey2 As String, cdKey3 As String) As enumSoftwareActivationStatus
        If SerialNumberIsValid(cdKey1, cdKey2, cdKey3, m_MaxDevice, m_expiryDate, m_KeyExpired) Then
            Return enumSoftwareActivationStatus.OK
        Else
            If m_KeyExpired Then
                Return enumSoftwareActivationStatus.PeriodExpired
            Else
                Return enumSoftwareActivationStatus.CdKeyNotValid
            End If

        End If
    End Function


    ''' <summary>
    ''' Each part must have at least 8 characters, and only the first 8 are read. Characters are
    ''' handled through their index in PosizioneLettere, and a character missing from the table
    ''' counts as 0. ExpiryDate is written only for keys that never expire or that have expired.
    ''' DeviceNumber is written only when the key passes.
    ''' </summary>
    Private Function SerialNumberIsValid(ByVal Key1 As String, ByVal Key2 As String, ByVal Key3 As String, ByRef DeviceNumber As Integer, ByRef ExpiryDate As DateTime, ByRef boolExpired As Boolean) As Boolean
        'genera Secondo quanto richiesto nello specifico  software n.050-LO-V1.0-I

        '                            0    1    2    3    4    5    6    7    8    9    10   11   12   13   14   15   16   17   18   19   20   21   22   23   24   25   26   27   28   29   30   31   32   33   34   35
        Dim PosizioneLettere() As String _
                             = {"T", "I", "3", "G", "A", "Y", "9", "N", "7", "Q", "6", "F", "S", "X", "M", "B", "Z", "R", "H", "D", "J", "4", "P", "C", "W", "U", "0", "K", "2", "8", "E", "5", "O", "1", "L", "V"}


        SerialNumberIsValid = False
        ' Or does not short-circuit, so all three comparisons run. VB string equality treats
        ' Nothing as an empty string.
        If Key1 = "" Or Key2 = "" Or Key3 = "" Then
            SerialNumberIsValid = False
            Exit Function
        End If

        ' Parts longer than 8 characters pass this test. Their extra characters take no part in
        ' any check or decoding.
        If Len(Key1) < 8 Or Len(Key2) < 8 Or Len(Key3) < 8 Then
            SerialNumberIsValid = False
            Exit Function
        End If

        ' Only Key1 carries a fixed prefix. Key2 and Key3 are recognised through their checksums
        ' alone.
        If Not Mid(Key1, 1, 2) = "RS" Then
            SerialNumberIsValid = False
            Exit Function
        End If

        Dim intChiave_1 As Integer = 0
        Dim intChiave_2 As Integer = 0
        Dim intChiave_3 As Integer = 0

        Dim intChiaveLocale_1 As Integer = 0
        Dim intChiaveLocale_2 As Integer = 0
        Dim intChiaveLocale_3 As Integer = 0
        Dim intChiaveLocale_4 As Integer = 0

        Dim i As Integer = 0

        Dim Chiave_1_1, Chiave_1_2, Chiave_1_3, Chiave_1_4 As String
        Dim Chiave_2_1, Chiave_2_2, Chiave_2_4 As String
        Dim Chiave_3_1, Chiave_3_2, Chiave_3_3, Chiave_3_4 As String
        Dim C1, C2, C3, C4, C5, C6, C7, C8 As String
        Chiave_1_1 = ""

        C1 = ""
        C2 = ""
        C3 = ""
        C4 = ""

        C5 = ""
        C6 = ""
        C7 = ""
        C8 = ""

        ' These operand characters come from Key2 positions 3, 5 and 8 and Key3 positions 3 and 6.
        ' Their indices are later subtracted from the data characters.
        Chiave_1_1 = Mid(Key2, 3, 1)
        Chiave_1_2 = Mid(Key2, 5, 1)
        Chiave_1_3 = Mid(Key2, 8, 1)

        Chiave_2_1 = Mid(Key3, 3, 1)
        Chiave_2_2 = Mid(Key3, 6, 1)


        Chiave_3_1 = Mid(Key1, 8, 1)
        Chiave_3_2 = Mid(Key2, 1, 1)
        Chiave_3_3 = Mid(Key3, 8, 1)

        intChiave_1 = 0
        intChiave_2 = 0
        intChiave_3 = 0
        'Costruzione del times casuale @ aleatorio
        For i = 1 To 8 'scansione degli 8 caratteri
            For k = 0 To 35 'ciclo di scasione dei caratteri

                ' For Key1 and Key3, the sum covers characters 1 to 7, because character 8 is
                ' their check character. Key1's sum includes the 'RS' prefix. For Key2, the sum
                ' covers characters 2 to 8, because its check character is the first.
                If i <> 8 Then
                    If PosizioneLettere(k) = Mid(Key1, i, 1) Then
                        intChiave_1 = intChiave_1 + k 'seleziono i caratteri j-esimi di Cdkey_1 e li aggiungo
                    End If
                    If PosizioneLettere(k) = Mid(Key3, i, 1) Then
                        intChiave_3 = intChiave_3 + k 'Chiave_3 
                    End If
                End If

                If Not i = 1 Then
                    If PosizioneLettere(k) = Mid(Key2, i, 1) Then
                        intChiave_2 = intChiave_2 + k 'Chiave_2 
                    End If
                End If

            Next k

        Next i

        ' Each sum is reduced mod 36 to select the expected check character. For example, a Key2
        ' sum of 100 gives 100 Mod 36 = 28, so Key2 must start with PosizioneLettere(28).
        intChiave_1 = intChiave_1 Mod 36
        intChiave_2 = intChiave_2 Mod 36
        intChiave_3 = intChiave_3 Mod 36

        Chiave_1_4 = PosizioneLettere(intChiave_1)
        Chiave_2_4 = PosizioneLettere(intChiave_2)
        Chiave_3_4 = PosizioneLettere(intChiave_3)

        ' All three check characters must match. A single mismatch rejects the key before anything
        ' is decoded.
        If Not (Mid(Key1, 8, 1) = Chiave_1_4 And Mid(Key2, 1, 1) = Chiave_2_4 And Mid(Key3, 8, 1) = Chiave_3_4) Then
            SerialNumberIsValid = False 'checksum non corrispondenti
            Exit Function
        End If

        intChiaveLocale_1 = 0
        intChiaveLocale_2 = 0
        intChiaveLocale_3 = 0
        intChiaveLocale_4 = 0

        Dim MeseDecenza As Integer

        MeseDecenza = 0
        Dim ChiaveLocale_5 As Integer

        ChiaveLocale_5 = 0
        Dim ChiaveLocale_6 As Integer

        ChiaveLocale_6 = 0
        Dim ChiaveLocale_7 As Integer

        ChiaveLocale_7 = 0
        Dim ChiaveLocale_8 As Integer

        ChiaveLocale_8 = 0
        Dim ChiaveLocale_1_Oper As Integer

        ChiaveLocale_1_Oper = 0
        Dim ChiaveLocale_2_Oper As Integer

        ChiaveLocale_2_Oper = 0
        Dim ChiaveLocale_3_Oper As Integer

        ChiaveLocale_3_Oper = 0
        Dim ChiaveLocale_4_Oper As Integer

        ChiaveLocale_4_Oper = 0
        Dim ChiaveLocale_5_Oper As Integer

        ChiaveLocale_5_Oper = 0

        ' The data characters are C1 to C4 from Key2 positions 2, 7, 6 and 4, and C5 to C9 from
        ' Key3 positions 4, 7, 1, 2 and 5. None of these overlap a checksum or operand position of
        ' the same part.
        C1 = Mid(Key2, 2, 1)
        C2 = Mid(Key2, 7, 1)
        C3 = Mid(Key2, 6, 1)
        C4 = Mid(Key2, 4, 1)

        C5 = Mid(Key3, 4, 1)
        C6 = Mid(Key3, 7, 1)
        C7 = Mid(Key3, 1, 1)
        C8 = Mid(Key3, 2, 1)
        Dim C9 As String
        C9 = Mid(Key3, 5, 1)

        ' The table entries are distinct, so each variable receives at most one match and stays 0
        ' if its character is absent.
        For i = 0 To 35 'scansione per la codifica
            If PosizioneLettere(i) = C1 Then
                intChiaveLocale_1 = i
            End If

            If PosizioneLettere(i) = C2 Then
                intChiaveLocale_2 = i
            End If

            If PosizioneLettere(i) = C3 Then
                intChiaveLocale_3 = i
            End If

            If PosizioneLettere(i) = C4 Then
                intChiaveLocale_4 = i
            End If

            If PosizioneLettere(i) = C5 Then
                ChiaveLocale_5 = i
            End If

            If PosizioneLettere(i) = C6 Then
                ChiaveLocale_6 = i
            End If

            If PosizioneLettere(i) = C7 Then
                ChiaveLocale_7 = i
            End If

            If PosizioneLettere(i) = C8 Then
                ChiaveLocale_8 = i
            End If

            If PosizioneLettere(i) = C9 Then
                MeseDecenza = i
            End If

            If PosizioneLettere(i) = Chiave_1_1 Then
                ChiaveLocale_1_Oper = i
            End If

            If PosizioneLettere(i) = Chiave_1_2 Then
                ChiaveLocale_2_Oper = i
            End If

            If PosizioneLettere(i) = Chiave_1_3 Then
                ChiaveLocale_3_Oper = i
            End If

            If PosizioneLettere(i) = Chiave_2_1 Then
                ChiaveLocale_4_Oper = i
            End If

            If PosizioneLettere(i) = Chiave_2_2 Then
                ChiaveLocale_5_Oper = i
            End If

        Next

        ' Each data index is decoded by subtracting an operand index mod 36, adding 36 once when
        ' negative. C1 and C4 pair with Key2's third character, C2 with its fifth, and C3 with its
        ' eighth. C9 and C5 pair with Key3's third character, and C6, C7 and C8 with its sixth.
        intChiaveLocale_1 = intChiaveLocale_1 - ChiaveLocale_1_Oper
        If intChiaveLocale_1 < 0 Then
            intChiaveLocale_1 = intChiaveLocale_1 + 36
        End If

        intChiaveLocale_2 = intChiaveLocale_2 - ChiaveLocale_2_Oper
        If intChiaveLocale_2 < 0 Then
            intChiaveLocale_2 = intChiaveLocale_2 + 36
        End If

        intChiaveLocale_3 = intChiaveLocale_3 - ChiaveLocale_3_Oper
        If intChiaveLocale_3 < 0 Then
            intChiaveLocale_3 = intChiaveLocale_3 + 36
        End If

        intChiaveLocale_4 = intChiaveLocale_4 - ChiaveLocale_1_Oper
        If intChiaveLocale_4 < 0 Then
            intChiaveLocale_4 = intChiaveLocale_4 + 36
        End If

        ChiaveLocale_5 = ChiaveLocale_5 - ChiaveLocale_4_Oper
        If ChiaveLocale_5 < 0 Then
            ChiaveLocale_5 = ChiaveLocale_5 + 36
        End If

        ChiaveLocale_6 = ChiaveLocale_6 - ChiaveLocale_5_Oper
        If ChiaveLocale_6 < 0 Then
            ChiaveLocale_6 = ChiaveLocale_6 + 36
        End If

        ChiaveLocale_7 = ChiaveLocale_7 - ChiaveLocale_5_Oper
        If ChiaveLocale_7 < 0 Then
            ChiaveLocale_7 = ChiaveLocale_7 + 36
        End If

        ChiaveLocale_8 = ChiaveLocale_8 - ChiaveLocale_5_Oper
        If ChiaveLocale_8 < 0 Then
            ChiaveLocale_8 = ChiaveLocale_8 + 36
        End If

        ' The decoded value 0..35 becomes a year from 2010 to 2045. For example, a decoded 7 gives
        ' 2017.
        ChiaveLocale_8 = ChiaveLocale_8 + 2010

        ' The month comes out in 0..35. A value of 0 builds a January date, and values from 13 up
        ' make New Date throw ArgumentOutOfRangeException on the next lines.
        MeseDecenza = MeseDecenza - ChiaveLocale_4_Oper
        If MeseDecenza < 0 Then
            MeseDecenza = MeseDecenza + 36
        End If

        Dim eData As Date
        ' eData is the first day of the month after the expiry month. December rolls over into
        ' January of the next year.
        If MeseDecenza = 12 Then
            eData = New Date(ChiaveLocale_8 + 1, 1, 1)
        Else
            eData = New Date(ChiaveLocale_8, MeseDecenza + 1, 1)
        End If


        ' Year 2010 with month 1 means no expiry. ExpiryDate becomes DateTime.MaxValue and the
        ' date checks are skipped.
        If ChiaveLocale_8 = 2010 And MeseDecenza = 1 Then
            ExpiryDate = DateTime.MaxValue
            boolExpired = False
        Else
            ' The key is valid through the end of the decoded month. It counts as expired only if
            ' the current year is later, or the year is equal and the current month is later.
            If Year(Now) > ChiaveLocale_8 Then
                SerialNumberIsValid = False
                ExpiryDate = eData
                boolExpired = True
                Exit Function
            ElseIf Year(Now) = ChiaveLocale_8 AndAlso Month(Now) > MeseDecenza Then
                SerialNumberIsValid = False
                ExpiryDate = eData
                boolExpired = True
                Exit Function
            End If
        End If

        ' The decoded C4 value is checked first: 2 or 10 gives 10, and 4 or 12 gives 50. Next, a
        ' decoded C3 value of 1 gives 0, and anything else gives 1. For example, C4 decoding to 12
        ' yields 50 whatever C3 holds.
        If intChiaveLocale_4 = 2 Or intChiaveLocale_4 = 10 Then
            DeviceNumber = 10
        ElseIf intChiaveLocale_4 = 4 Or intChiaveLocale_4 = 12 Then
            DeviceNumber = 50
        ElseIf intChiaveLocale_3 = 1 Then
            DeviceNumber = 0
        Else
            DeviceNumber = 1
        End If

        SerialNumberIsValid = True

    End Function

    ''' <summary>
    ''' The original encoded string is passed to CheckData along with the decoded parts. CheckData
    ''' decodes it again before comparing the local ID.
    ''' </summary>
    Public Function SoftwareActivationStatus() As enumSoftwareActivationStatus
        Dim loader As New LoaderConfig
        Dim ActivationKey As String

        ActivationKey = loader.cdKeyLocalID

        ' This call must come first: it fills cdKey_1 to cdKey_3, which the next line reads as
        ' arguments.
        Call ActivationKeyDecrypto(ActivationKey)

        Return CheckData(cdKey_1, cdKey_2, cdKey_3, ActivationKey)

    End Function

End Class
