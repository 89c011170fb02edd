' Validates a three-part suite serial key and turns the payload hidden in it into an expiry date,
' a customer number and a set of module flags, which callers then read through the properties.
' CheckCDKey runs SuiteSerialNumberIsValid, which checks the format and three checksum symbols,
' decodes payload values as wrapped differences between pairs of key symbols, and tests the expiry
' month. If the key has not expired, it uses Int2Bin to turn those values into bit strings and
' sets each flag from a bit, then lets an edition bit override the whole module set. The results
' live in the private fields and in the base class's expiryDate and KeyExpired. WebCal, also in
' this file, separately checks 25-character web licences and builds and checks activation keys
' that bind a web licence to a machine ID.
Partial Public Class SofwareActivationSuiteWeb
    Inherits SofwareActivationBase

    ''' <summary>
    ''' These fields keep their defaults until a key gets past the checksum and expiry checks in
    ''' SuiteSerialNumberIsValid. An expired or malformed key leaves whatever an earlier call
    ''' decoded.
    ''' </summary>
    Private m_CustomerNumber As Integer = 0
    Private m_boolSkipActivation As Boolean = False
    Private m_boolProximEnabled As Boolean = False
    Private m_boolXTermEnabled As Boolean = False
    Private m_boolMiniEnabled As Boolean = False
    Private m_boolRenleRenEnabled As Boolean = False
    Private m_boolMMDEnabled As Boolean = False
    Private m_boolMiniMDEnabled As Boolean = False
    Private m_boolNaNoEnabled As Boolean = False
    Private m_boolGuardTourEnabled As Boolean = False
    Private m_boolTimeAttendanceEnabled As Boolean = False
    Private m_boolOnlyConfigVersionRenleRen As Boolean = False
    Private m_boolOnlyConfigVersionNaNo As Boolean = False
    Private m_boolSSSVersionRenleRen As Boolean = False
    Private m_boolSSSVersionNaNo As Boolean = False


    Public Function SoftwareActivationStatus(ByVal cdKeyLocalID As String) As enumSoftwareActivationStatus
        ' The decrypt step runs before CheckData, so cdKey_1, cdKey_2 and cdKey_3 are read only
        ' after ActivationKeyDecrypto has processed this same local ID.
        ActivationKeyDecrypto(cdKeyLocalID)
        Return CheckData(cdKey_1, cdKey_2, cdKey_3, cdKeyLocalID)

    End Function

    Public Overrides Function CheckCDKey(ByVal cdKey1 As String, ByVal cdKey2 As String, ByVal cdKey3 As String) As enumSoftwareActivationStatus
        ' An expired key also makes SuiteSerialNumberIsValid return False, so m_KeyExpired is what
        ' tells an expiry apart from a malformed key.
        If SuiteSerialNumberIsValid(cdKey1, cdKey2, cdKey3) = True Then Return enumSoftwareActivationStatus.OK
        If m_KeyExpired Then Return enumSoftwareActivationStatus.PeriodExpired
        Return enumSoftwareActivationStatus.CdKeyNotValid
    End Function

    Private Function Int2Bin(ByVal Num As Long) As String


        'Converting Integer to Binary.

        Dim Bin As String
        Dim CNum As Long
        Dim TmpStr As String
        Dim i As Integer
        Dim CValue As Long

        ' Builds the digits from least to most significant by repeated halving. For example, 5
        ' gives remainders 1 and 0, then the leftover 1, which makes "101".
        CNum = Num
        Bin = ""
        TmpStr = ""

        While CNum > 1
            CValue = CNum Mod 2
            TmpStr = CValue & TmpStr
            CNum = CNum \ 2
        End While

        ' The loop stops at 1 or 0, so the last quotient is prepended here. This is also why an
        ' input of 0 yields "0" and not an empty string.
        TmpStr = CNum & TmpStr

        ' Pads on the left to a multiple of four characters, so "101" becomes "0101" and 0 becomes
        ' "0000". Values from 16 to 35 become eight characters, for example 35 becomes "00100011",
        ' which moves every bit position the callers read.
        If Len(TmpStr) Mod 4 Then
            For i = 1 To 4 - Len(TmpStr) Mod 4

                TmpStr = "0" & TmpStr 'Pad with zeroes
            Next i
        End If

        Bin = TmpStr

        Int2Bin = Bin
    End Function


    ''' <summary>
    ''' Returns True only when the key passes the format check, the checksum and the expiry test. On
    ''' that path it also rewrites every module flag and the customer number. Each symbol stands for
    ''' its index in MultiplyArray, and all the arithmetic is done modulo 36, the table's length.
    ''' </summary>
    Private Function SuiteSerialNumberIsValid(ByVal Key1 As String, ByVal Key2 As String, ByVal Key3 As String) As Boolean


        Dim MultiplyArray() As String = {"T", "I", "3", "G", "A", "Y", "9", "N", "7", "Q", "6", "F", "S", "X", "M", "B", "Z", "R", "H", "D", "J", "4", "P", "C", "W", "U", "0", "K", "2", "8", "E", "5", "O", "1", "L", "V"}
        SuiteSerialNumberIsValid = False


        ' Each part needs at least eight characters because positions up to 8 are read. Any extra
        ' characters are ignored.
        If Key1 = "" Or Key2 = "" Or Key3 = "" Then
            Return False
        ElseIf Len(Key1) < 8 Or Len(Key2) < 8 Or Len(Key3) < 8 Then
            Return False
        End If

        If Mid(Key1, 1, 2) <> "SW" Then
            Return False
        End If


        Dim CheckNumber1, CheckNumber2, CheckNumber3 As Integer
        Dim CheckNumberK1, CheckNumberK2, CheckNumberK3 As Integer
        Dim CheckNumberK4, CheckNumberK5, CheckNumberK6 As Integer
        Dim CheckNumberK7, CheckNumberK8, CheckNumberK9 As Integer
        Dim CheckNumberK10, CheckNumberK11, CheckNumberK12, CheckNumberK13 As Integer
        Dim CheckNumberK14 As Integer
        Dim CheckSymbol1 As String = Mid(Key2, 3, 1)
        Dim CheckSymbol2 As String = Mid(Key2, 5, 1)
        Dim CheckSymbol3 As String = Mid(Key2, 8, 1)
        Dim CheckSymbol4 As String = Mid(Key3, 3, 1)
        Dim CheckSymbol5 As String = Mid(Key3, 6, 1)
        Dim CheckSymbol6, CheckSymbol1K3, CheckSymbol2K2 As String
        Dim CheckSymbolK1, CheckSymbolK2, CheckSymbolK3 As String
        Dim SearchLoop, i As Integer

        'Step 1
        CheckSymbol6 = Mid(Key1, 8, 1)
        CheckSymbol1K3 = Mid(Key2, 1, 1)
        CheckSymbol2K2 = Mid(Key3, 8, 1)

        CheckNumber1 = 0 : CheckNumber2 = 0 : CheckNumber3 = 0
        ' Sums the table indices of characters 1–7 of Key1 and Key3 and of characters 2–8 of Key2,
        ' leaving out the check position of each part. A character that is not in the table adds
        ' nothing. The leading "SW" of Key1 is part of its sum.
        For i = 1 To 8
            For SearchLoop = 0 To 35
                If i <> 8 Then
                    If MultiplyArray(SearchLoop) = Mid(Key1, i, 1) Then CheckNumber1 += SearchLoop
                    If MultiplyArray(SearchLoop) = Mid(Key3, i, 1) Then CheckNumber3 += SearchLoop
                End If
                If i <> 1 Then If MultiplyArray(SearchLoop) = Mid(Key2, i, 1) Then CheckNumber2 += SearchLoop
            Next
        Next

        ' For example, a sum of 40 gives 40 Mod 36 = 4, so the check character must be the table
        ' entry at index 4. Key1 and Key3 carry their check character in position 8, and Key2
        ' carries it in position 1.
        CheckNumber1 = CheckNumber1 Mod 36 : CheckNumber2 = CheckNumber2 Mod 36 : CheckNumber3 = CheckNumber3 Mod 36
        CheckSymbolK1 = MultiplyArray(CheckNumber1)
        CheckSymbolK2 = MultiplyArray(CheckNumber2)
        CheckSymbolK3 = MultiplyArray(CheckNumber3)
        If Mid(Key1, 8, 1) = CheckSymbolK1 And Mid(Key2, 1, 1) = CheckSymbolK2 And Mid(Key3, 8, 1) = CheckSymbolK3 Then

            CheckNumberK1 = 0 : CheckNumberK2 = 0 : CheckNumberK3 = 0 : CheckNumberK4 = 0
            CheckNumberK5 = 0 : CheckNumberK6 = 0 : CheckNumberK7 = 0 : CheckNumberK8 = 0
            CheckNumberK9 = 0 : CheckNumberK10 = 0 : CheckNumberK11 = 0 : CheckNumberK12 = 0
            CheckNumberK13 = 0 : CheckNumberK14 = 0

            Dim Symbol1K1 As String = Mid(Key2, 2, 1)
            Dim Symbol2K1 As String = Mid(Key2, 7, 1)
            Dim Symbol3K1 As String = Mid(Key2, 6, 1)
            Dim Symbol4K1 As String = Mid(Key2, 4, 1)
            Dim Symbol1K2 As String = Mid(Key3, 4, 1)
            Dim Symbol2K2 As String = Mid(Key3, 7, 1)
            Dim Symbol3K2 As String = Mid(Key3, 1, 1)
            Dim Symbol3K3 As String = Mid(Key3, 2, 1)
            Dim Symbol4K2 As String = Mid(Key3, 5, 1)

            ' Converts each symbol to its table index. A symbol that is not in the table leaves
            ' its value at 0.
            For i = 0 To 35
                If MultiplyArray(i) = Symbol1K1 Then CheckNumberK1 = i
                If MultiplyArray(i) = Symbol2K1 Then CheckNumberK2 = i
                If MultiplyArray(i) = Symbol3K1 Then CheckNumberK3 = i
                If MultiplyArray(i) = Symbol4K1 Then CheckNumberK4 = i
                If MultiplyArray(i) = Symbol1K2 Then CheckNumberK5 = i
                If MultiplyArray(i) = Symbol2K2 Then CheckNumberK6 = i
                If MultiplyArray(i) = Symbol3K2 Then CheckNumberK7 = i
                If MultiplyArray(i) = Symbol3K3 Then CheckNumberK8 = i
                If MultiplyArray(i) = Symbol4K2 Then CheckNumberK9 = i
                If MultiplyArray(i) = CheckSymbol1 Then CheckNumberK10 = i
                If MultiplyArray(i) = CheckSymbol2 Then CheckNumberK11 = i
                If MultiplyArray(i) = CheckSymbol3 Then CheckNumberK12 = i
                If MultiplyArray(i) = CheckSymbol4 Then CheckNumberK13 = i
                If MultiplyArray(i) = CheckSymbol5 Then CheckNumberK14 = i


            Next

            ' Each payload value is a payload index minus a key-symbol index, wrapped into the
            ' range 0 to 35. For example, 3 − 10 = −7, and adding 36 gives 29. CheckSymbol1 is the
            ' key for K1 and K4, CheckSymbol4 is the key for K5 and K9, and CheckSymbol5 is the
            ' key for K6, K7 and K8.
            CheckNumberK1 -= CheckNumberK10
            If CheckNumberK1 < 0 Then CheckNumberK1 += 36

            CheckNumberK2 -= CheckNumberK11
            If CheckNumberK2 < 0 Then CheckNumberK2 += 36

            CheckNumberK3 -= CheckNumberK12
            If CheckNumberK3 < 0 Then CheckNumberK3 += 36

            CheckNumberK4 -= CheckNumberK10
            If CheckNumberK4 < 0 Then CheckNumberK4 += 36

            CheckNumberK5 -= CheckNumberK13
            If CheckNumberK5 < 0 Then CheckNumberK5 += 36

            CheckNumberK6 -= CheckNumberK14
            If CheckNumberK6 < 0 Then CheckNumberK6 += 36

            CheckNumberK7 -= CheckNumberK14
            If CheckNumberK7 < 0 Then CheckNumberK7 += 36

            CheckNumberK8 -= CheckNumberK14
            If CheckNumberK8 < 0 Then CheckNumberK8 += 36
            ' K8 becomes a year counted from 2010. The wrapped offset of 0 to 35 covers the years
            ' 2010 to 2045.
            CheckNumberK8 += 2010

            CheckNumberK9 -= CheckNumberK13
            If CheckNumberK9 < 0 Then CheckNumberK9 += 36

            Dim intExpiryDate As Date
            ' K9 is the last valid month, so the stored expiry date is the first day of the
            ' following month. Month 12 rolls over to January 1 of the next year.
            If CheckNumberK9 = 12 Then
                intExpiryDate = New Date(CheckNumberK8 + 1, 1, 1)
            Else
                intExpiryDate = New Date(CheckNumberK8, CheckNumberK9 + 1, 1)
            End If

            ' The year offset 0 together with month 1 marks a key that never expires, so the date
            ' test is skipped.
            If CheckNumberK8 = 2010 And CheckNumberK9 = 1 Then
                expiryDate = Date.MaxValue
                KeyExpired = False
            Else
                ' A key stays valid through the whole of its month. For example, a key for year
                ' 2020 and month 6 fails from July 2020 on. These exits return before any flag is
                ' written.
                If Year(Now) > CheckNumberK8 Then
                    SuiteSerialNumberIsValid = False
                    expiryDate = intExpiryDate
                    KeyExpired = True
                    Exit Function
                ElseIf Year(Now) = CheckNumberK8 Then
                    If Month(Now) > CheckNumberK9 Then
                        SuiteSerialNumberIsValid = False
                        expiryDate = intExpiryDate
                        KeyExpired = True
                        Exit Function
                    End If
                End If
            End If

            ' The first match wins, so K4 = 2 or K4 = 10 gives 10 whatever K3 holds. K4 = 10 also
            ' sets the skip flag below.
            If CheckNumberK4 = 2 Or CheckNumberK4 = 10 Then
                m_CustomerNumber = 10
            ElseIf CheckNumberK3 = 1 Then
                m_CustomerNumber = 0
            Else
                m_CustomerNumber = 1
            End If

            If CheckNumberK4 >= 8 Then
                m_boolSkipActivation = True
            Else
                m_boolSkipActivation = False
            End If

            Dim strBin As String = ""
            ' For values below 16, Int2Bin returns four characters, with position 1 as the highest
            ' bit. For example, K1 = 9 gives "1001", which turns on GuardTour and the RenleRen
            ' config edition and leaves position 3 off. K1 values of 16 or more give eight
            ' characters whose first four are zeros.
            strBin = Int2Bin(CheckNumberK1)
            If Mid(strBin, 1, 1) = "1" Then m_boolGuardTourEnabled = True Else m_boolGuardTourEnabled = False

            If Mid(strBin, 3, 1) = "1" Then m_boolOnlyConfigVersionNaNo = True Else m_boolOnlyConfigVersionNaNo = False
            If Mid(strBin, 4, 1) = "1" Then m_boolOnlyConfigVersionRenleRen = True Else m_boolOnlyConfigVersionRenleRen = False

            strBin = Int2Bin(CheckNumberK2)
            If Mid(strBin, 4, 1) = "1" Then m_boolTimeAttendanceEnabled = True Else m_boolTimeAttendanceEnabled = False
            If Mid(strBin, 2, 1) = "1" Then m_boolSSSVersionNaNo = True Else m_boolSSSVersionNaNo = False
            If Mid(strBin, 1, 1) = "1" Then m_boolSSSVersionRenleRen = True Else m_boolSSSVersionRenleRen = False

            ' The three 4-bit groups are joined into one string: positions 1–4 come from K5, 5–8
            ' from K6 and 9–12 from K7. A value above 15 makes its group eight characters long and
            ' shifts every later position.
            strBin = Int2Bin(CheckNumberK5)
            strBin += Int2Bin(CheckNumberK6)
            strBin += Int2Bin(CheckNumberK7)
            If Mid(strBin, 1, 1) = "1" Then m_boolProximEnabled = True Else m_boolProximEnabled = False
            If Mid(strBin, 3, 1) = "1" Then m_boolXTermEnabled = True Else m_boolXTermEnabled = False
            If Mid(strBin, 5, 1) = "1" Then m_boolMiniEnabled = True Else m_boolMiniEnabled = False
            If Mid(strBin, 7, 1) = "1" Then m_boolRenleRenEnabled = True Else m_boolRenleRenEnabled = False
            If Mid(strBin, 9, 1) = "1" Then m_boolMMDEnabled = True Else m_boolMMDEnabled = False
            If Mid(strBin, 11, 1) = "1" Then m_boolNaNoEnabled = True Else m_boolNaNoEnabled = False
            If Mid(strBin, 12, 1) = "1" Then m_boolMiniMDEnabled = True Else m_boolMiniMDEnabled = False

            ' This block runs after all bits are decoded, so an edition flag replaces the
            ' module flags and customer number set above. Only the first match applies, in
            ' this order: RenleRen config, NaNo config, SSS RenleRen, SSS NaNo.
            If m_boolOnlyConfigVersionRenleRen = True Then
                m_boolGuardTourEnabled = False
                m_boolTimeAttendanceEnabled = False
                m_CustomerNumber = 1
                m_boolProximEnabled = False
                m_boolXTermEnabled = False
                m_boolRenleRenEnabled = True
                m_boolMiniEnabled = False
                m_boolMMDEnabled = False
                m_boolMiniMDEnabled = False
                m_boolNaNoEnabled = False
            ElseIf m_boolOnlyConfigVersionNaNo = True Then
                m_boolGuardTourEnabled = False
                m_boolTimeAttendanceEnabled = False
                m_CustomerNumber = 1
                m_boolProximEnabled = False
                m_boolXTermEnabled = False
                m_boolRenleRenEnabled = False
                m_boolMiniEnabled = False
                m_boolMMDEnabled = False
                m_boolMiniMDEnabled = False
                m_boolNaNoEnabled = True

            ElseIf m_boolSSSVersionRenleRen = True Then
                m_boolGuardTourEnabled = True
                m_boolTimeAttendanceEnabled = False
                m_CustomerNumber = 1
                m_boolProximEnabled = False
                m_boolXTermEnabled = False
                m_boolRenleRenEnabled = True
                m_boolMiniEnabled = False
                m_boolMMDEnabled = False
                m_boolMiniMDEnabled = False
                m_boolNaNoEnabled = False
            ElseIf m_boolSSSVersionNaNo = True Then
                m_boolGuardTourEnabled = False
                m_boolTimeAttendanceEnabled = True
                m_CustomerNumber = 1
                m_boolProximEnabled = False
                m_boolXTermEnabled = True
                m_boolRenleRenEnabled = True
                m_boolMiniEnabled = False
                m_boolMMDEnabled = False
                m_boolMiniMDEnabled = False
                m_boolNaNoEnabled = True
            End If

            ' Reaching this line means the flags above now describe this key.
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' A setter changes only the in-memory flag. The next key that passes SuiteSerialNumberIsValid
    ''' overwrites all these module and edition values.
    ''' </summary>
    Public Property boolSkipActivation() As Boolean
        Get
            Return m_boolSkipActivation
        End Get
        Set(ByVal value As Boolean)
            m_boolSkipActivation = value
        End Set
    End Property

    Public Property boolProximEnabled() As Boolean
        Get
            Return m_boolProximEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolProximEnabled = value
        End Set
    End Property
    Public Property boolXTermEnabled() As Boolean
        Get
            Return m_boolXTermEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolXTermEnabled = value
        End Set
    End Property
    Public Property boolMiniEnabled() As Boolean
        Get
            Return m_boolMiniEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolMiniEnabled = value
        End Set
    End Property
    Public Property boolRenleRenEnabled() As Boolean
        Get
            Return m_boolRenleRenEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolRenleRenEnabled = value
        End Set
    End Property
    Public Property boolMMDEnabled() As Boolean
        Get
            Return m_boolMMDEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolMMDEnabled = value
        End Set
    End Property
    Public Property boolMiniMDEnabled() As Boolean
        Get
            Return m_boolMiniMDEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolMiniMDEnabled = value
        End Set
    End Property
    Public Property boolNaNoEnabled() As Boolean
        Get
            Return m_boolNaNoEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolNaNoEnabled = value
        End Set
    End Property
    Public Property boolGuardTourEnabled() As Boolean
        Get
            Return m_boolGuardTourEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolGuardTourEnabled = value
        End Set
    End Property
    Public Property boolTimeAttendanceEnabled() As Boolean
        Get
            Return m_boolTimeAttendanceEnabled
        End Get
        Set(ByVal value As Boolean)
            m_boolTimeAttendanceEnabled = value
        End Set
    End Property
    Public Property boolOnlyConfigVersionRenleRen() As Boolean
        Get
            Return m_boolOnlyConfigVersionRenleRen
        End Get
        Set(ByVal value As Boolean)
            m_boolOnlyConfigVersionRenleRen = value
        End Set
    End Property
    Public Property boolOnlyConfigVersionNaNo() As Boolean
        Get
            Return m_boolOnlyConfigVersionNaNo
        End Get
        Set(ByVal value As Boolean)
            m_boolOnlyConfigVersionNaNo = value
        End Set
    End Property
    Public Property boolSSSVersionRenleRen() As Boolean
        Get
            Return m_boolSSSVersionRenleRen
        End Get
        Set(ByVal value As Boolean)
            m_boolSSSVersionRenleRen = value
        End Set
    End Property
    Public Property boolSSSVersionNaNo() As Boolean
        Get
            Return m_boolSSSVersionNaNo
        End Get
        Set(ByVal value As Boolean)
            m_boolSSSVersionNaNo = value
        End Set
    End Property
    ''' <summary>
    ''' Holds 0, 1 or 10 after a key passes, or whatever value a caller set here.
    ''' </summary>
    Public Property CustomerNumber() As Integer
        Get
            Return m_CustomerNumber
        End Get
        Set(ByVal value As Integer)
            m_CustomerNumber = value
        End Set
    End Property
End Class

Public Class WebCal
    ''' <summary>
    ''' Decripto and Cripto are both called with the arguments 0 and 200 throughout WebCal, so an
    ''' activation key built by ActivationKeyCrypto is split again by ActivationKeyDecrypto.
    ''' </summary>
    Dim myCrypt As New Encryption
    Dim actBase As New SofwareActivationBase
    'se retur = WebCalKey -1 KO serial corrupted
    Public Function CheckWebLicIsGood(ByVal strLicence As String, Optional DescryptKey As Boolean = True) As Integer
        Dim MultiplyArray As String() = {"S", "D", "q", "N", "m", "H", "z", "W", "v", "1", "C", "x", "0", "s", "L", "e", "X", "h", "R", "i", "2", "o", "M", "B", "f", "J", "k", "d", "5", "T", "a", "E", "3", "t", "8", "g", "I", "6", "F", "r", "b", "Q", "w", "V", "Y", "A", "j", "O", "9", "Z", "P", "l", "7", "U", "4", "p", "G", "y", "n", "u", "K", "c"}
        Dim i, SearchLoop, CRC2, stringCRC, CRC1, i3 As Integer
        Dim CheckCRC1, CheckCRC2, CheckWebCalKey As String
        Dim CRCChar As String = ""
        Dim CRC2Char As String = ""
        Dim CRC1Char1 As String = ""
        Dim CRC1Char2 As String = ""
        Dim tmpCRC1 As Integer = 0
        Dim tmpCRC2 As Integer = 0
        Dim CRC1Char2Num As Integer = 0
        Dim CRC2Char2Num As Integer = 0

        CheckWebCalKey = ""
        CheckCRC1 = ""
        CheckCRC2 = ""

        i = -1

        SearchLoop = 0
        CRC2 = 0
        CRC1 = 0
        stringCRC = 0

        If Len(strLicence) <> 25 Then
            Return (i)
        End If

        If DescryptKey = True Then
            strLicence = myCrypt.Decripto(strLicence, 0, 200)
        End If

        If Mid(strLicence, 1, 3) <> "WWW" Then
            Return (i)
        End If

        Try

            CRCChar = Mid(strLicence, 17, 1)
            CRC2Char = Mid(strLicence, 12, 1)
            CRC1Char1 = Mid(strLicence, 22, 1)
            CRC1Char2 = Mid(strLicence, 15, 1)

            ' Looks up four marker characters in a 62-entry table. Their indices are then used as
            ' decimal digits to form two character positions inside the licence.
            For SearchLoop = 0 To (61)

                If MultiplyArray(SearchLoop) = CRCChar Then tmpCRC2 = SearchLoop
                If MultiplyArray(SearchLoop) = CRC2Char Then tmpCRC1 = SearchLoop
                If MultiplyArray(SearchLoop) = CRC1Char1 Then CRC1Char2Num = SearchLoop
                If MultiplyArray(SearchLoop) = CRC1Char2 Then CRC2Char2Num = SearchLoop

            Next

            ' Joining two indices forms the number. For example, indices 1 and 5 give "15", which
            ' converts to position 15. A joined value of 0 makes Mid throw, and the Catch block
            ' turns that into −1.
            CRC1 = tmpCRC2 & tmpCRC1
            CRC2 = CRC1Char2Num & CRC2Char2Num
            CheckCRC1 = Mid(strLicence, CRC1, 1)
            CheckCRC2 = Mid(strLicence, CRC2, 1)
            For SearchLoop = 0 To (61)
                If MultiplyArray(SearchLoop) = CheckCRC1 Then CRC1 = SearchLoop
                If MultiplyArray(SearchLoop) = CheckCRC2 Then CRC2 = SearchLoop
            Next

            ' The result again joins two numbers as text. For example, 3 and 7 give 37, and 12 and
            ' 4 give 124.
            i = CRC1 & CRC2

            stringCRC = 0

            ' The checksum adds the table indices of every character except position 20, which
            ' holds the check symbol itself. Characters that are not in the table add nothing.
            For SearchLoop = 1 To Len(strLicence)
                If SearchLoop <> 20 Then
                    For i3 = 0 To 61
                        If MultiplyArray(i3) = Mid(strLicence, SearchLoop, 1) Then
                            stringCRC = stringCRC + i3
                        End If
                    Next
                End If
            Next

            ' The sum is reduced Mod 61, so the check symbol is always one of the first 61 table
            ' entries.
            stringCRC = stringCRC Mod 61

            If Mid(strLicence, 20, 1) = MultiplyArray(stringCRC) Then
                Return (i)
            Else
                Return (-1)
            End If
        Catch ex As Exception
            Return (-1)
        End Try

    End Function

    Public Function CheckWebUserChecksumIsGood(ByVal strUser As String, ByVal strPwd As String, ByVal intID As Integer, ByVal intChecksum As Integer) As Boolean

        Return intChecksum = CalcolaWebUserChecksum(strUser, strPwd, intID)

    End Function

    ''' <summary>
    ''' Adds the character codes of the user name and password to a start value of 57, adds the ID,
    ''' then maps the total into a fixed band. For example, user "a" (97), password "b" (98) and ID
    ''' 3 give 57 + 97 + 98 + 3 = 255. Then 255 Mod 117 = 21, and 21 + 1957 = 1978. With
    ''' non-negative totals the result falls between 1957 and 2073. A Nothing user name or password
    ''' throws on .Length.
    ''' </summary>
    Public Function CalcolaWebUserChecksum(ByVal strUser As String, ByVal strPwd As String, ByVal intID As Integer) As Integer
        Dim i, c As Integer
        c = 57
        For i = 1 To strUser.Length
            c = c + Asc(Mid(strUser, i, 1))
        Next
        For i = 1 To strPwd.Length
            c = c + Asc(Mid(strPwd, i, 1))
        Next
        c += intID

        Return ((c Mod 117) + 1957)
    End Function

    ''' <summary>
    ''' Both halves of the decrypted activation key must match: the local ID of this machine and the
    ''' web licence key the caller passes in.
    ''' </summary>
    Public Function CheckData(ByVal WebCalKey As String, ByVal activationKey As String) As enumWebCalActivationStatus
        Dim strDecriptedLocalID As String
        Dim strDecriptedWebCalKey As String = ""

        strDecriptedLocalID = ""
        ' strDecriptedWebCalKey starts as "", so if decryption or splitting fails it stays "" and
        ' the local ID is also returned as "".
        ActivationKeyDecrypto(activationKey, strDecriptedWebCalKey, strDecriptedLocalID)
        If ut.MyComputerLocalID <> strDecriptedLocalID Or WebCalKey <> strDecriptedWebCalKey Then
            Return enumWebCalActivationStatus.NotValid
        End If


        Return enumWebCalActivationStatus.OK

    End Function

    ''' <summary>
    ''' The decrypted text is split at a fixed point: the first 25 characters are the web licence
    ''' key and the rest is the machine ID. Text shorter than 25 characters throws on Substring; the
    ''' exception is swallowed, and decriptedWebCalKey keeps the value the caller passed in.
    ''' </summary>
    Public Sub ActivationKeyDecrypto(ByVal activationKey As String, ByRef decriptedWebCalKey As String, ByRef decriptedLocalID As String)
        decriptedLocalID = ""

        Try
            Dim strTmp As String = myCrypt.Decripto(activationKey, 0, 200)
            decriptedWebCalKey = strTmp.Substring(0, 25)
            decriptedLocalID = strTmp.Substring(25)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the text that ActivationKeyDecrypto later splits at character 25, so WebCalKey has to
    ''' be exactly 25 characters for the two halves to come back apart correctly. Any exception
    ''' yields "".
    ''' </summary>
    Public Function ActivationKeyCrypto(ByVal WebCalKey As String, ByVal LocalID As String) As String
        Try
            Dim strTmp As String = WebCalKey & LocalID
            Return myCrypt.Cripto(strTmp, 0, 200)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Enum enumWebCalActivationStatus
        OK
        NotValid
    End Enum

End Class
